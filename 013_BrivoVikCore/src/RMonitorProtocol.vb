' Turns RMonitor-style comma-separated text lines, whose first field is a $ command, into timing
' messages for live sockets, database replay and text-file replay. Socket text passes through a CR
' LF line buffer, database rows arrive one line at a time, and files are split into lines by
' ParseFile; all three end in ProcessIndividualString. That method returns the raw line as a
' RawTextMessage plus any decoded heartbeat, competitor, driver, session, class, lap or crossing
' messages. Heartbeat processing keeps per-instance state (session start time of day, previous
' race timer, last heartbeat time of day, track status) that later lines depend on, so lines must
' be fed through one instance in arrival order. A new session name from $B resets that state and
' the category aliases.
Imports System.Globalization
Imports BeldeVel.Core.NETStandard.Communication
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages

''' <summary>
''' The GUID in the attribute is the same one GetProtocolID parses, so the two must be changed
''' together.
''' </summary>
<TSMessageParserAttribute("{FF551402-78B8-4BC6-9E6A-7C713C8B5E4D}", "RMonitor", "1.0.0")> Public Class RMonitorProtocol
    Implements ISocketTSMessageParser, IDatabaseReplayTSMessageParser, ITextReplayTSMessageParser

    Private myTextReplayTimer As Timers.Timer
    Private myIsReplayRunning As Boolean = True

    ''' <summary>
    ''' Time of day taken from field 3 of the most recent $F heartbeat; $J crossings are stamped
    ''' with it, so a crossing seen before any heartbeat carries 0.
    ''' </summary>
    Private myLastTimeFromHeartbeat As Double = 0
    Private myTimeAtLastHeartbeat As Date = Date.Now
    ''' <summary>
    ''' When True, every $H line is dropped entirely and is not even passed on as raw text.
    ''' </summary>
    Protected myIgnoreBestLapTimeMessages As Boolean = False
    ''' <summary>
    ''' Last non-empty quoted $B session name; because it starts empty, the first real session name
    ''' always counts as a new session.
    ''' </summary>
    Private myLastSessionName As String = ""
    Private myPreviousRaceTime As Double = Double.MaxValue ' myPreviousRaceTime is protect to handle timing glitch where race timer resets when green/yellow flag comes out

    ''' <summary>
    ''' Race time computed by the latest fully parsed heartbeat; Double.MaxValue until the first
    ''' one.
    ''' </summary>
    Protected myRaceTime As Double = Double.MaxValue
    ''' <summary>
    ''' Maps category IDs from $A, $COMP and $C lines to descriptions; cleared in HandleNewSession.
    ''' </summary>
    Protected myCategoryAlias As New CategoryAlias

    ''' <summary>
    ''' Splits socket text into lines on CR LF (bytes 13 and 10); the lines it returns are what
    ''' ProcessSocketStream parses.
    ''' </summary>
    Private myBuffer As New StringReceiveBuffer(System.Text.Encoding.ASCII.GetString(New Byte() {13, 10}))
    ''' <summary>
    ''' Passed unchanged into every HeartbeatMessage; only the protected constructor can set it to
    ''' False.
    ''' </summary>
    Private myAllowHeartbeatTimeCorrelation As Boolean = True
    ''' <summary>
    ''' Time of day at which the session's race timer stood at zero, with Double.MaxValue meaning
    ''' not known; set by 00:00:00 and 00:00:01 heartbeats and by the drift re-base, cleared by
    ''' 00:59:59.999 and HandleNewSession.
    ''' </summary>
    Private mySessionStartTimeOfDay As Double = Double.MaxValue
    ''' <summary>
    ''' Counts consecutive heartbeats whose measured start time disagrees with the stored one by
    ''' more than 2; any agreeing heartbeat resets it to 0.
    ''' </summary>
    Private updateSessionStartTimeCounter As Integer
    ''' <summary>
    ''' Updated on every $F line before the remaining fields are parsed, so it changes even when the
    ''' rest of the heartbeat fails.
    ''' </summary>
    Private myLastTrackStatus As eTrackStatus = eTrackStatus.Unknown

    ''' <summary>
    ''' Shared by all instances; in this class it only logs file read errors.
    ''' </summary>
    Private Shared logger As ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

#Region "Interface Implementations"

    Public Sub New()
        myAllowHeartbeatTimeCorrelation = True
    End Sub

    ''' <summary>
    ''' Lets subclasses choose whether heartbeats allow time correlation; the public constructor
    ''' always enables it.
    ''' </summary>
    Protected Sub New(anAllowHeartbeatTimeCorrelation As Boolean)
        myAllowHeartbeatTimeCorrelation = anAllowHeartbeatTimeCorrelation
    End Sub

    ''' <summary>
    ''' Each line from the buffer is parsed in order; lines that yield Nothing add nothing, so the
    ''' result can be empty. Parsing updates heartbeat and session state as it goes.
    ''' </summary>
    Public Function ProcessSocketStream(streamData As String, socketID As String) As BaseTimingMessage() Implements ISocketTSMessageParser.ProcessSocketStream
        Dim myIndividualCommands() As String = myBuffer.ReceiveData(streamData)

        Dim myCompleteMessageArray As New List(Of BaseTimingMessage)
        For Each myIndividualCommand As String In myIndividualCommands
            Dim myMessage = ProcessIndividualString(myIndividualCommand)
            If myMessage IsNot Nothing Then
                myCompleteMessageArray.AddRange(myMessage)
            End If
        Next
        Return myCompleteMessageArray.ToArray()
    End Function

    ''' <summary>
    ''' Database rows are already single lines, so the text skips the line buffer and goes straight
    ''' to ProcessIndividualString; a Nothing result becomes an empty array. ParseFile also sends
    ''' each file line through here.
    ''' </summary>
    Public Overridable Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        Dim myCompleteMessageArray As New List(Of BaseTimingMessage)
        Dim myMessage = ProcessIndividualString(streamData)
        If myMessage IsNot Nothing Then
            myCompleteMessageArray.AddRange(myMessage)
        End If
        Return myCompleteMessageArray.ToArray()
    End Function

    Public Event ErrorReceivedFromTSServer As ErrorReceivedFromTSServerHandler Implements ISocketTSMessageParser.ErrorReceivedFromTSServer
    Public Event SendDataToServer As EventHandler(Of SendDataToServerEventArgs) Implements ISocketTSMessageParser.SendDataToServer

#End Region

    Protected ReadOnly Property LastTrackStatus As eTrackStatus
        Get
            Return myLastTrackStatus
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for lines that should vanish entirely (no $ prefix, too few fields for some
    ''' commands, or filtered $G and $H cases) and otherwise at least the raw line, followed by
    ''' decoded messages. A parse error inside a command falls back to the raw line alone.
    ''' </summary>
    Protected Overridable Function ProcessIndividualString(aString As String) As BaseTimingMessage()
        aString = aString.Trim()

        ' Fields are split on every comma, including commas inside quotes, so the field positions
        ' below assume quoted text holds no commas. An empty line gives one empty field, which the
        ' length check below rejects.
        Dim myLineElements As String() = aString.Split((","c).ToString(), StringSplitOptions.None)

        'Check that there are elements
        If myLineElements.Count = 0 Then
            Return Nothing
        End If

        'Check that line starts with a $
        If myLineElements(0).Length < 1 Then
            Return Nothing
        End If

        ' Only the first character is tested here; the Select Case then needs the whole first
        ' field to match exactly, so unknown $ commands fall to Case Else and give raw text only.
        If myLineElements(0)(0) <> "$" Then
            Return Nothing
        End If

        'Process the messages that start with $
        Select Case myLineElements(0)

            ' Heartbeat: field 1 lap count, fields 2 and 3 two times of day, field 4 race timer,
            ' field 5 flag text.
            Case "$F"
                If myLineElements.Count < 6 Then
                    Return Nothing
                Else
                    Try
                        ' Flag text is unquoted and lower-cased, so Green and GREEN both match;
                        ' anything not listed, including an empty flag, maps to Unknown.
                        Dim myCurrentStatus As String = myLineElements(5).Trim(""""c).Trim().ToLower()

                        Dim myNewTrackStatus As eTrackStatus
                        Select Case myCurrentStatus
                            Case "green"
                                myNewTrackStatus = eTrackStatus.Green
                            Case "yellow"
                                myNewTrackStatus = eTrackStatus.Yellow
                            Case "red"
                                myNewTrackStatus = eTrackStatus.Red
                            Case "finish"
                                myNewTrackStatus = eTrackStatus.Checkered
                            Case Else
                                myNewTrackStatus = eTrackStatus.Unknown
                        End Select
                        ' Stored before the numeric fields are parsed, so a heartbeat that then
                        ' throws still updates LastTrackStatus.
                        myLastTrackStatus = myNewTrackStatus

                        ' CInt throws on a non-numeric lap, which drops the heartbeat and returns
                        ' only the raw line through the Catch.
                        Dim myLapCount As Integer = CInt(myLineElements(1))

                        Dim myHeartbeatTimeOfDay As Double = LapTimeStrings.ConvertTimeStringToDouble(myLineElements(2).Trim(""""c), CultureInfo.InvariantCulture)
                        Dim myTimeOfDay As Double = LapTimeStrings.ConvertTimeStringToDouble(myLineElements(3).Trim(""""c), CultureInfo.InvariantCulture)
                        Dim myRaceTimer As Double = LapTimeStrings.ConvertTimeStringToDouble(myLineElements(4).Trim(""""c), CultureInfo.InvariantCulture)

                        ' Start of the race expressed as time of day, wrapped by one day when the
                        ' race began before midnight; e.g. time of day 30 with race timer 300
                        ' gives -270, stored as 86130.
                        Dim myMeasuredStartTime As Double = myTimeOfDay - myRaceTimer
                        If myMeasuredStartTime < 0 Then
                            myMeasuredStartTime += (24 * 3600)
                        End If
                        ' A start time that moves by more than 2 only counts as drift once a start
                        ' time is known; while it is unknown the counter stays at 0, so this path
                        ' never sets the first start time.
                        If mySessionStartTimeOfDay <> Double.MaxValue AndAlso Math.Abs(myMeasuredStartTime - mySessionStartTimeOfDay) > 2 Then
                            updateSessionStartTimeCounter += 1
                        Else
                            updateSessionStartTimeCounter = 0
                        End If

                        ' After the sixth consecutive disagreeing heartbeat the stored start is
                        ' replaced by the newly measured one; the next heartbeat then agrees and
                        ' resets the counter, so a single glitch cannot move the start time.
                        If updateSessionStartTimeCounter > 5 Then
                            mySessionStartTimeOfDay = myTimeOfDay - myRaceTimer
                            If mySessionStartTimeOfDay < 0 Then
                                mySessionStartTimeOfDay += 24 * 3600
                            End If
                        End If

                        'Race timer resets after green is displayed but rmonitor then keeps going past the race timer end time which muddles things
                        'as the heartbeats start to indicate a race time that is much larger than what is expected
                        'This code is the most egregious hack to compensate for the purposeful RMonitor bug
                        If myPreviousRaceTime <> Double.MaxValue Then
                            ' Fires only when the timer dropped by more than 100 to exactly 0,
                            ' e.g. previous 1800 then 0. The heartbeat is swallowed and
                            ' myPreviousRaceTime is not updated, so further zero readings keep
                            ' being swallowed; a drop to a non-zero value is accepted.
                            If (myPreviousRaceTime - 100) > myRaceTimer Then
                                If myRaceTimer = 0 Then
                                    Return {New RawTextMessage(aString)}
                                End If
                            End If
                        End If
                        myPreviousRaceTime = myRaceTimer

                        ' Defaults to the raw race timer. The anchors below compare the field text
                        ' exactly, so only those precise spellings change the start time.
                        Dim myCalculatedRaceTime = myRaceTimer
                        Dim myRaceTimeString = myLineElements(4).Trim(""""c)
                        ' A reading of 00:00:00 or 00:00:01 pins the start at this heartbeat;
                        ' 00:59:59.999 clears the start and reports race time 0.
                        If myRaceTimeString = "00:00:00" Then
                            mySessionStartTimeOfDay = myTimeOfDay
                        ElseIf myRaceTimeString = "00:00:01" Then
                            mySessionStartTimeOfDay = myTimeOfDay - 1
                        ElseIf myRaceTimeString = "00:59:59.999" Then
                            mySessionStartTimeOfDay = Double.MaxValue
                            myCalculatedRaceTime = 0
                        End If

                        ' With a known start earlier than the current time of day, race time is
                        ' counted from that start instead of trusting the raw timer; when the time
                        ' of day is at or before the start, e.g. just after midnight, the raw
                        ' timer is kept.
                        If (mySessionStartTimeOfDay <> Double.MaxValue) AndAlso (myTimeOfDay > mySessionStartTimeOfDay) Then
                            myCalculatedRaceTime = myTimeOfDay - mySessionStartTimeOfDay
                            If myRaceTimer - myCalculatedRaceTime > 86390 Then 'Means the myCalculated race time is more than 10 seconds greater than the actualraceimer which can only happen when the race timer rolls backs
                                ' E.g. a raw timer of 86395 against a calculated 3 gives a
                                ' difference of 86392, above 86390, so the calculated time becomes
                                ' 86403.
                                myCalculatedRaceTime += (24 * 3600)
                            End If
                        End If

                        ' These change only on a heartbeat that parses fully; later $J lines read
                        ' the time of day stored here.
                        myLastTimeFromHeartbeat = myTimeOfDay
                        myTimeAtLastHeartbeat = Date.Now
                        myRaceTime = myCalculatedRaceTime


                        ' Field 2 goes out as the heartbeat time and field 3 as the time of day,
                        ' next to the calculated rather than the raw race time.
                        Return {New RawTextMessage(aString),
                                New HeartbeatMessage(myNewTrackStatus,
                                                     myLapCount,
                                                     myHeartbeatTimeOfDay,
                                                     myCalculatedRaceTime,
                                                     myTimeOfDay,
                                                     myAllowHeartbeatTimeCorrelation)}
                    Catch ex As Exception
                        Return {New RawTextMessage(aString)}
                    End Try
                End If
            ' Competitor: field 1 car number, 2 transponder, 3 overall position, 4 last name, 5
            ' first name, 7 category ID; eight fields are required although field 6 is not read.
            Case "$A"
                If myLineElements.Count < 8 Then
                    Return Nothing
                Else
                    Try
                        Dim myCarNumberString As String = myLineElements(1).Trim(""""c).Trim()
                        Dim myTransponderID As String = myLineElements(2).Trim(""""c).Trim()
                        Dim myOverallRacingPosition As Integer
                        ' An empty or non-numeric position becomes -1 without failing the line.
                        Try
                            If myLineElements(3) Is Nothing Then
                                myOverallRacingPosition = -1
                            Else
                                If myLineElements(3).Length <= 0 Then
                                    myOverallRacingPosition = -1
                                Else
                                    myOverallRacingPosition = CInt(myLineElements(3))
                                End If
                            End If

                        Catch ex As Exception
                            myOverallRacingPosition = -1
                        End Try


                        Dim myLastName As String = myLineElements(4).Trim(""""c).Trim()
                        Dim myFirstName As String = myLineElements(5).Trim(""""c).Trim()

                        Dim myCategoryAssoc As String = myLineElements(7)

                        Dim myDriverMessages As New List(Of DriverMessage)
                        ' When either name has a slash or the last name is non-empty, both names
                        ' are split on slashes into one DriverMessage per non-empty piece, the
                        ' piece in the last-name slot and an empty first name. E.g. last
                        ' Smith/Jones with first Ann gives three drivers: Smith, Jones, Ann.
                        Dim myHasNoName As Boolean = myLastName.Contains("/") Or myFirstName.Contains("/")
                        Dim myCheckNoName As Boolean = (myLastName <> "")

                        If myHasNoName Or myCheckNoName Then
                            Dim myLastNames As String() = myLastName.Split("/")
                            For mLast As Integer = 0 To myLastNames.Count - 1
                                If myLastNames(mLast).Trim() <> "" Then
                                    myDriverMessages.Add(New DriverMessage("", myLastNames(mLast).Trim, myCarNumberString, True))
                                End If
                            Next
                            Dim myFirstNames As String() = myFirstName.Split("/")
                            Dim myMainFirstName = myFirstName
                            For mFirst As Integer = 0 To myFirstNames.Count - 1
                                If myFirstNames(mFirst).Trim() <> "" Then
                                    myDriverMessages.Add(New DriverMessage("", myFirstNames(mFirst).Trim, myCarNumberString, True))
                                    myMainFirstName = myFirstNames(mFirst).Trim()
                                End If
                            Next
                            myFirstName = ""
                        Else 'has only one name
                            ' Reached only with an empty last name and no slashes: the first-name
                            ' field is split at its first space, e.g. Ann Lee gives first Ann and
                            ' last Lee, while Ann alone gives an empty first name and last name
                            ' Ann.
                            Dim mySpaceIndex As Integer = myFirstName.IndexOf(" ")
                            If mySpaceIndex < 0 Then mySpaceIndex = 0
                            Dim myDriverFirstName As String = myFirstName.Substring(0, mySpaceIndex).Trim()
                            Dim myDriverLastName As String = myFirstName.Substring(mySpaceIndex).Trim()
                            myDriverMessages.Add(New DriverMessage(myDriverFirstName, myDriverLastName, myCarNumberString, True))
                        End If
                        Dim myCategoryName = myCategoryAssoc

                        Dim myMessageCount As Integer = myDriverMessages.Count
                        ' VB array bounds are inclusive, so this holds count plus 2 slots: raw
                        ' line at 0, competitor at 1, then the drivers from index 2 onward.
                        Dim myMessageArray(myMessageCount + 1) As BaseTimingMessage
                        myMessageArray(0) = New RawTextMessage(aString)

                        ' The position parsed above is passed on with status RaceUnknown and the
                        ' category ID resolved through the alias map.
                        myMessageArray(1) = New CompetitorMessage(
                            myCarNumberString,
                            myTransponderID,
                            myOverallRacingPosition,
                            eOverallCompStatus.RaceUnknown,
                            myCategoryAlias.GetCategoryDescription(myCategoryName),
                            "%^&*&^%",
                            "%^&*&^%")


                        For i = 0 To myMessageCount - 1
                            myMessageArray(i + 2) = myDriverMessages.Item(i)
                        Next

                        Return myMessageArray
                    Catch ex As Exception
                        Return {New RawTextMessage(aString)}
                    End Try
                End If
            ' Produces the same message layout as $A, but the category ID is field 3 and there is
            ' no position field.
            Case "$COMP"
                If myLineElements.Count < 8 Then
                    Return Nothing
                Else
                    Try
                        Dim myCarNumberString As String = myLineElements(1).Trim(""""c).Trim()
                        Dim myTransponderID As String = myLineElements(2).Trim(""""c).Trim()
                        Dim myCategoryAssoc As String = myLineElements(3)
                        Dim myLastName As String = myLineElements(4).Trim(""""c).Trim()
                        Dim myFirstName As String = myLineElements(5).Trim(""""c).Trim()

                        Dim myDriverMessages As New List(Of DriverMessage)
                        Dim myHasNoName As Boolean = myLastName.Contains("/") Or myFirstName.Contains("/")
                        Dim myCheckNoName As Boolean = (myLastName <> "")
                        If myHasNoName Or myCheckNoName Then
                            Dim myLastNames As String() = myLastName.Split("/")
                            For mLast As Integer = 0 To myLastNames.Count - 1
                                If myLastNames(mLast).Trim() <> "" Then
                                    myDriverMessages.Add(New DriverMessage("", myLastNames(mLast).Trim, myCarNumberString, True))
                                End If
                            Next
                            Dim myFirstNames As String() = myFirstName.Split("/")
                            Dim myMainFirstName = myFirstName
                            For mFirst As Integer = 0 To myFirstNames.Count - 1
                                If myFirstNames(mFirst).Trim() <> "" Then
                                    myDriverMessages.Add(New DriverMessage("", myFirstNames(mFirst).Trim, myCarNumberString, True))
                                    myMainFirstName = myFirstNames(mFirst).Trim()
                                End If
                            Next
                            myFirstName = ""

                        Else 'has only one name
                            Dim mySpaceIndex As Integer = myFirstName.IndexOf(" ")
                            If mySpaceIndex < 0 Then mySpaceIndex = 0
                            Dim myDriverFirstName As String = myFirstName.Substring(0, mySpaceIndex).Trim()
                            Dim myDriverLastName As String = myFirstName.Substring(mySpaceIndex).Trim()
                            myDriverMessages.Add(New DriverMessage(myDriverFirstName, myDriverLastName, myCarNumberString, True))
                        End If

                        Dim myCategoryName = myCategoryAssoc

                        Dim myMessageCount As Integer = myDriverMessages.Count
                        Dim myMessageArray(myMessageCount + 1) As BaseTimingMessage
                        myMessageArray(0) = New RawTextMessage(aString)

                        ' Passes -999 where $A passes its parsed position.
                        myMessageArray(1) = New CompetitorMessage(
                        myCarNumberString,
                        myTransponderID,
                        -999,
                        eOverallCompStatus.RaceUnknown,
                        myCategoryAlias.GetCategoryDescription(myCategoryName),
                        "%^&*&^%",
                        "%^&*&^%")

                        For i = 0 To myMessageCount - 1
                            myMessageArray(i + 2) = myDriverMessages.Item(i)
                        Next

                        Return myMessageArray
                    Catch ex As Exception
                        Return {New RawTextMessage(aString)}
                    End Try
                End If
            ' Session: field 1 session type text, field 2 a quoted session name.
            Case "$B"
                If myLineElements.Count < 3 Then
                    Return Nothing
                Else
                    Try
                        Dim mySessionTypeText As String = myLineElements(1)
                        Dim mySessionName As String = myLineElements(2).Trim()

                        ' Names of two characters or fewer, such as an empty quoted pair, produce
                        ' only the raw line.
                        If mySessionName.Length <= 2 Then
                            Return {New RawTextMessage(aString)}
                        End If


                        'There are times when the SessionName is "" making the event name
                        If (mySessionName(0) = """") AndAlso (mySessionName(mySessionName.Length - 1) = """") Then
                            Dim mySessionNameString = mySessionName.Trim(""""c).Trim()

                            If String.IsNullOrEmpty(mySessionNameString) Then
                                Return {New RawTextMessage(aString)}
                            End If

                            Dim myProtocolMessage As New RawTextMessage(aString)

                            ' Only a change of name resets state, so repeated $B lines for the
                            ' same session keep the start time and category aliases.
                            Dim myDetectedNewSession As Boolean = (myLastSessionName <> mySessionNameString)

                            If myDetectedNewSession Then
                                myLastSessionName = mySessionNameString
                                Me.HandleNewSession()
                            End If

                            ' All three messages share the raw message's time stamp; the session
                            ' info carries UTCOffset Double.MaxValue and this parser instance.
                            Return {myProtocolMessage,
                                    New EventMessage(mySessionNameString,
                                                     myProtocolMessage.MessageTime),
                                    New SessionInfoMessage(mySessionTypeText,
                                                           mySessionNameString,
                                                           eSessionType.Unknown,
                                                           Me,
                                                           myProtocolMessage.MessageTime) With {.UTCOffset = Double.MaxValue}}
                        Else
                            ' An unquoted session name is not treated as a session.
                            Return {New RawTextMessage(aString)}
                        End If

                    Catch ex As Exception
                        Return {New RawTextMessage(aString)}
                    End Try

                End If
            ' Class: field 1 class ID, field 2 class name; the description returned for the pair
            ' is used for both ClassInformationMessage arguments.
            Case "$C"
                If myLineElements.Count < 3 Then
                    Return Nothing
                Else
                    Try
                        Dim myClassIDString As String = myLineElements(1)
                        Dim myClassNameString As String = myLineElements(2).Trim(""""c).Trim()

                        Dim myClassName As String = myCategoryAlias.GetCategoryDescription(myClassIDString, myClassNameString)

                        Return {New RawTextMessage(aString),
                                New ClassInformationMessage(myClassName,
                                                            myClassName)}
                    Catch ex As Exception
                        Return {New RawTextMessage(aString)}
                    End Try

                End If

            Case "$E"
                'Only one track so track changed message not necessary
                Return {New RawTextMessage(aString)}
            ' Passing time for one car: field 2 car number, field 3 sector or line number, field 4
            ' time.
            Case "$G"
                If myLineElements.Count < 5 Then
                    Return Nothing
                Else
                    Try
                        Dim myCarNumberString As String = myLineElements(2).Trim(""""c).Trim()
                        ' An empty, non-numeric or zero number drops the line entirely, raw text
                        ' included; a time that is not positive keeps only the raw text.
                        If myLineElements(3) = "" Then
                            Return Nothing
                        End If
                        Dim mySectorNo As Integer
                        Dim mySectorNoValid As Boolean = Integer.TryParse(myLineElements(3), mySectorNo)
                        If mySectorNoValid = True Then
                            If mySectorNo <> 0 Then
                                Dim mySectorTimeDouble As Double = LapTimeStrings.ConvertTimeStringToDouble(myLineElements(4).Trim(""""c).Trim(), CultureInfo.InvariantCulture)

                                If mySectorTimeDouble > 0 Then
                                    ' The number goes in the second argument and the time in the
                                    ' last, with -1 in the others.
                                    Return {New RawTextMessage(aString),
                                            New LaptimeResultsUpdateMessage(myCarNumberString,
                                                                            mySectorNo,
                                                                            -1,
                                                                            -1,
                                                                            -1,
                                                                            mySectorTimeDouble)}
                                Else
                                    Return {New RawTextMessage(aString)}
                                End If
                            Else
                                Return Nothing
                            End If
                        Else
                            Return Nothing
                        End If
                    Catch ex As Exception
                        Return {New RawTextMessage(aString)}
                    End Try
                End If
            ' Best lap: field 2 car number, field 3 lap, field 4 best lap time.
            Case "$H"
                If myIgnoreBestLapTimeMessages = True Then
                    Return Nothing
                End If
                ' Unlike $G, a short $H line still yields its raw text; an empty or zero lap drops
                ' it entirely, and a non-numeric lap yields raw text through the Catch.
                If myLineElements.Count < 5 Then
                    Return {New RawTextMessage(aString)}
                Else
                    Try
                        Dim myCarNumberString As String = myLineElements(2).Trim(""""c).Trim()

                        If myLineElements(3) = "" Then
                            Return Nothing
                        End If

                        Dim myLap As Integer = CInt(myLineElements(3))
                        If myLap = 0 Then
                            Return Nothing
                        End If

                        Dim myBestLapTimeDouble As Double = LapTimeStrings.ConvertTimeStringToDouble(myLineElements(4).Trim(""""c).Trim(), CultureInfo.InvariantCulture)

                        ' Best lap time goes in the fourth argument and the lap in the fifth, with
                        ' -1 in the others.
                        Return {New RawTextMessage(aString),
                                New LaptimeResultsUpdateMessage(myCarNumberString,
                                                                -1,
                                                                -1,
                                                                myBestLapTimeDouble,
                                                                myLap,
                                                                -1)}

                    Catch ex As Exception
                        Return {New RawTextMessage(aString)}
                    End Try

                End If
            Case "$I"
                Return {New RawTextMessage(aString), CreateDefault1SectorTrack()}
            ' Line crossing: field 1 ID, fields 2 and 3 two times; both an advanced crossing,
            ' stamped with the last heartbeat's time of day, and a basic crossing are returned.
            Case "$J"
                If myLineElements.Count < 4 Then
                    Return {New RawTextMessage(aString)}
                Else
                    Try
                        Dim myFlagID As String = myLineElements(1).Trim(""""c).Trim()
                        Dim mySectorStartTime As Double = LapTimeStrings.ConvertTimeStringToDouble(myLineElements(2).Trim(""""c), CultureInfo.InvariantCulture)
                        Dim mySectorFinishTime As Double = LapTimeStrings.ConvertTimeStringToDouble(myLineElements(3).Trim(""""c), CultureInfo.InvariantCulture)

                        Return {New RawTextMessage(aString),
                         New AdvSectorTimeLineCrossing(myFlagID,
                                                       "1",
                                                       myLastTimeFromHeartbeat,
                                                       mySectorStartTime,
                                                       True,
                                                       mySectorFinishTime,
                                                       False),
                         New BasicTimeCrossingMessage(myFlagID,
                                                      mySectorStartTime,
                                                      mySectorFinishTime,
                                                      False,
                                                      False)
                        }
                    Catch ex As Exception
                        Return {New RawTextMessage(aString)}
                    End Try

                End If
            Case Else
                Return {New RawTextMessage(aString)}
        End Select
    End Function

    ''' <summary>
    ''' Parses the same GUID as the class attribute.
    ''' </summary>
    Protected Overridable Function GetProtocolID() As Guid
        Return Guid.Parse("{FF551402-78B8-4BC6-9E6A-7C713C8B5E4D}")
    End Function

    ''' <summary>
    ''' Is called when an rMonitor messages containing a new session is identified
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub HandleNewSession()

        ' Clearing both race-time anchors lets the next session's heartbeats set a fresh start
        ' time and stops the reset check comparing against the old session's timer.
        myCategoryAlias.ResetDictionary()
        mySessionStartTimeOfDay = Double.MaxValue
        myPreviousRaceTime = Double.MaxValue
    End Sub

    ''' <summary>
    ''' Allows for tracking of Categories in the UnknownCategoryContainer dictionary object so that when the category is identified it can be retrieved and sent to the client
    ''' </summary>
    ''' <param name="aMessage"></param>
    ''' <param name="anID"></param>
    ''' <remarks></remarks>
    Protected Sub AddMessageToUnknownCatList(aMessage As CompetitorMessage, anID As String)
        ' A competitor already queued with the same CompetitorID is kept and the new message
        ' ignored, so each competitor is queued once, with its first ID.
        For Each myMessage As UnknownCategoryContainer In myListOfUnkownCategoryContainers
            If myMessage.Message.CompetitorID = aMessage.CompetitorID Then
                Exit Sub
            End If
        Next
        myListOfUnkownCategoryContainers.Add(New UnknownCategoryContainer(aMessage, anID))
    End Sub

    ''' <summary>
    ''' Checks if the input ID is different
    ''' </summary>
    ''' <param name="anID"></param>
    ''' <remarks></remarks>
    Protected Function HandleNewCategoryIDReceived(anID As String) As List(Of BaseTimingMessage)
        Dim myCompetitorMessageList As New List(Of BaseTimingMessage)
        Dim myName As String = myCategoryAlias.GetCategoryDescription(anID)
        ' An ID still described as Unknown leaves the queue untouched and returns an empty list.
        If myName = "Unknown" Then

        Else
            ' Walks backwards so RemoveAt does not shift entries not yet visited; each matching
            ' queued competitor is rebuilt with the resolved description and removed, so it is
            ' released at most once.
            For i = myListOfUnkownCategoryContainers.Count - 1 To 0 Step -1
                If myListOfUnkownCategoryContainers(i).UnknownID = anID Then
                    Dim myOldCompMessage = myListOfUnkownCategoryContainers(i).Message
                    ' ID, number, transponder, team and make are copied from the queued message;
                    ' the resolved description and the constant 11 fill the rest.
                    Dim myNewCompMessage As New CompetitorMessage(
                        myOldCompMessage.CompetitorID,
                        myOldCompMessage.CompetitorNumber,
                        myOldCompMessage.TransponderNumber,
                        11,
                        myName,
                        myOldCompMessage.TeamName,
                        myOldCompMessage.CarMake)

                    myCompetitorMessageList.Add(myNewCompMessage)

                    myListOfUnkownCategoryContainers.RemoveAt(i)
                End If
            Next
        End If

        Return myCompetitorMessageList
    End Function

    ''' <summary>
    ''' Pairs a competitor message with the category ID that was unknown when it arrived.
    ''' </summary>
    Protected Class UnknownCategoryContainer
        Public Property Message As CompetitorMessage
        Public Property UnknownID As String
        Public Sub New(aMessage As CompetitorMessage, anID As String)
            Me.Message = aMessage
            Me.UnknownID = anID

        End Sub

    End Class

    ''' <summary>
    ''' Queue shared by AddMessageToUnknownCatList and HandleNewCategoryIDReceived.
    ''' </summary>
    Protected myListOfUnkownCategoryContainers As List(Of UnknownCategoryContainer) = New List(Of RMonitorProtocol.UnknownCategoryContainer)

    Protected Overridable Function CreateDefault1SectorTrack() As AdvTrackInformationMessage
        Dim myNewSectorDefinition As New SectorInfo("S1", "1", "1", 1000, True, True)

        Dim mySectorList As New List(Of SectorInfo)
        mySectorList.Add(myNewSectorDefinition)
        Dim myNewTrackMessage As New AdvTrackInformationMessage(mySectorList,
                                                                New List(Of SectorInfo),
                                                                New List(Of SectorInfo),
                                                                New List(Of SpeedTrapInfo),
                                                                New List(Of SectorInfo),
                                                                "Default RMonitor Track",
                                                                1000,
                                                                1,
                                                                "1",
                                                                False)

        Return myNewTrackMessage
    End Function

    ''' <summary>
    ''' Does nothing on connect; subclasses can override.
    ''' </summary>
    Public Overridable Sub HandleSocketConnectionMade(args As HandleSocketConnectionMadeArgs) Implements ISocketTSMessageParser.HandleSocketConnectionMade
    End Sub

    Protected Overridable Function GetInitializationMessages() As BaseTimingMessage() Implements ISocketTSMessageParser.GetInitializationMessages
        Dim myMessageList(0) As BaseTimingMessage
        'Add the track info message with 1 sector so that it is there by default
        myMessageList(0) = CreateDefault1SectorTrack()

        Return myMessageList
    End Function

    ''' <summary>
    ''' Returns the index of the first crossing message, as produced from $J lines, or the list
    ''' count when there is none; raw and heartbeat messages before it are skipped.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(aRawMessageList As List(Of BaseTimingMessage)) As Integer Implements ITextReplayTSMessageParser.FastForwardToBeginningOfSession
        Dim myIndex As Integer = 0
        Do Until myIndex >= aRawMessageList.Count OrElse (TypeOf aRawMessageList(myIndex) Is BasicTimeCrossingMessage Or TypeOf aRawMessageList(myIndex) Is AdvSectorTimeLineCrossing)
            myIndex += 1

        Loop
        Return myIndex
    End Function

    ''' <summary>
    ''' Reads the file character by character so that a CR, an LF or any run of them ends a line;
    ''' blank lines are therefore never produced, and a final line without a terminator is still
    ''' kept.
    ''' </summary>
    Public Function ParseFile(aFilePath As String) As BaseTimingMessage() Implements ITextReplayTSMessageParser.ParseFile
        Dim myStringList As New List(Of String)
        Dim myMessageList As New List(Of BaseTimingMessage)
        Dim myCurrentString As String = String.Empty

        Dim myByte As Integer
        Try
            Using reader As IO.StreamReader = IO.File.OpenText(aFilePath)
                myByte = reader.Read()
                Do Until myByte = -1
                    If (Not (myByte = 13 OrElse myByte = 10)) Then
                        myCurrentString &= ChrW(myByte)
                        myByte = reader.Read()
                    Else
                        myStringList.Add(myCurrentString)
                        myCurrentString = String.Empty
                        Do Until myByte <> 13 AndAlso myByte <> 10
                            myByte = reader.Read()
                        Loop
                    End If
                Loop
            End Using
            If Not String.IsNullOrEmpty(myCurrentString) Then
                myStringList.Add(myCurrentString)
            End If
        Catch ex As Exception
            ' A read error is logged and the lines collected so far are still parsed below.
            logger.Warn(ex, "{184EE2D9-3071-4918-BDAC-91C54103A871}", "Error reading RMonitor file")
        End Try

        ' Lines go through ProcessDatabaseStream in file order on this instance, so heartbeat and
        ' session state build up as in a live feed, and a subclass override of that method also
        ' applies here.
        For Each myString As String In myStringList
            myString = myString.Trim()
            If Not String.IsNullOrEmpty(myString) Then
                Dim myResult As BaseTimingMessage() = Me.ProcessDatabaseStream(myString, "")
                If myResult IsNot Nothing Then
                    myMessageList.AddRange(myResult)
                End If
            End If
        Next

        Return myMessageList.ToArray()

    End Function

    ''' <summary>
    ''' Does nothing when the connection ends; subclasses can override.
    ''' </summary>
    Public Overridable Sub HandleSocketConnectionEnded() Implements ISocketTSMessageParser.HandleSocketConnectionEnded

    End Sub

    ''' <summary>
    ''' Fixed value of 5000 reported to the socket layer.
    ''' </summary>
    Public ReadOnly Property Timeout As Integer Implements ISocketTSMessageParser.Timeout
        Get
            Return 5000
        End Get
    End Property
End Class
