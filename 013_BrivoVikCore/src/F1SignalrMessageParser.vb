' Turns the live-timing stream of a SignalR hub, or a text replay of it, into the program's timing
' messages. Live frames enter through ProcessWebSocketData and replay files through ParseFile.
' Both keep each raw line as a RawTextMessage in one three-element JSON array shape, decompress
' ".z" topics, and pass the parsed object to ReadMessage, which dispatches by topic to the Process
' methods. Those methods share mutable instance state: SessionStartDateTime sets the base
' subtracted from every time of day, DriversEntered and LapsCompleted gate TimingData per car, and
' TrackStatus with IsSafetyCarOut is carried into each heartbeat. Session times equal times of day
' until SessionInfo, SessionData or SessionStatus sets a start.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices.Marshalling
Imports System.Text.Json
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.Helpers
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports NLog

<TSMessageParser("{CCE266CF-2145-4B93-93D6-6AED35C79150}", "F1 SignalR", "1.0.0")>
Public Class F1SignalrMessageParser
    Implements ISignalrMessageParser
    Implements ITextReplayTSMessageParser

    ''' <summary>
    ''' Warnings from LoadArchivedReplayText go through this shared logger.
    ''' </summary>
    Private Shared logger As ExtendedLogger = LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))

    ''' <summary>
    ''' Seconds since midnight of SessionStartDateTime, the base each processor subtracts from a
    ''' message's time of day. A start of 14:00:00 gives 50400, so a message at 14:05:30 (50730)
    ''' lands at session time 330. The date part is dropped, and values passed to the setter are
    ''' discarded.
    ''' </summary>
    Public Property SessionStartTime As Double
        Get
            Return SessionStartDateTime.TimeOfDay.TotalSeconds
        End Get
        Set(value As Double)

        End Set
    End Property

    ''' <summary>
    ''' Shared temporary directory under which GetCacheFileName builds replay cache paths.
    ''' </summary>
    Public Shared CacheDir As Object = BeldeVel.Core.NETFramework.Helpers.WindowsFileHelpers.GetTemporaryDirectory("BrivoVik")
    ''' <summary>
    ''' Encoding ParseFile uses to read replay files.
    ''' </summary>
    Public Shared MsgStringEncoding As System.Text.Encoding = System.Text.Encoding.UTF8

    ''' <summary>
    ''' Set by the first SessionData message. From then on ProcessSessionStatus returns nothing, so
    ''' the start time comes only from SessionData.
    ''' </summary>
    Public UseSessionData As Boolean = False
    ''' <summary>
    ''' Latches the first "Started" status, so the session start is set only once per instance.
    ''' </summary>
    Public HasSessionStarted As Boolean = False
    ''' <summary>
    ''' True between a safety-car deployment and the next track-wide clear, so that clear sends one
    ''' closing SafetyCarMessage.
    ''' </summary>
    Public IsSafetyCarOut As Boolean = False
    ''' <summary>
    ''' Both names start empty so ParseFile can fill them from the file name; SessionInfo overwrites
    ''' them.
    ''' </summary>
    Public SessionName As String = ""
    Public EventName As String = ""
    ''' <summary>
    ''' ReadMessage sets this on the first message so the hardcoded session and track are emitted
    ''' once.
    ''' </summary>
    Public DefinedTrackYet = False

    ''' <summary>
    ''' Keyed by car number. A car present here counts toward the 20-car limit and lets its
    ''' TimingData through. False marks an entry built from position data, which a later DriverList
    ''' entry may replace; ProcessEntryMessage stores whether the team name is non-null.
    ''' </summary>
    Public DriversEntered As New Dictionary(Of Integer, Boolean)
    ''' <summary>
    ''' Highest lap count seen per car, reset to 0 whenever the car is entered. ProcessTimingData
    ''' compares NumberOfLaps against it to drop repeated sector times.
    ''' </summary>
    Public LapsCompleted As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' UTC start of the session. Until it is set, its time of day is zero and session times equal
    ''' times of day.
    ''' </summary>
    Public SessionStartDateTime As DateTime
    ''' <summary>
    ''' Current track state carried in every heartbeat; ProcessTrackStatus and
    ''' ProcessRaceControlMessage change it.
    ''' </summary>
    Public TrackStatus As eTrackStatus = eTrackStatus.Green

    ''' <summary>
    ''' Shared across instances. When True, ReadMessage skips the hardcoded session info,
    ''' ProcessPositionData enters no cars, and ProcessEntryMessage builds entries even for cars
    ''' with missing names.
    ''' </summary>
    Public Shared IsArchiveReplay = False

    ''' <summary>
    ''' When True, ReadMessage drops the TrackStatus topic, so flags come from race control
    ''' messages. LoadArchivedReplayText clears it when a race control stream holds no flag
    ''' messages.
    ''' </summary>
    Public Shared UseRCMForStatus = True

    Public Event SendDataToServer As EventHandler(Of SendDataToServerEventArgs) Implements ISignalrMessageParser.SendDataToServer

    ''' <summary>
    ''' Fallback last names keyed by car number. They are used only when ProcessPositionData enters
    ''' a car before DriverList has named it; unknown numbers get "UNKNOWN".
    ''' </summary>
    Public Shared DriverNames As New Dictionary(Of Integer, String) From {
        {1, "VERSTAPPEN"},
        {3, "RICCIARDO"},
        {4, "NORRIS"},
        {5, "VETTEL"},
        {6, "LATIFI"},
        {10, "GASLY"},
        {11, "PEREZ"},
        {14, "ALONSO"},
        {16, "LECLERC"},
        {18, "STROLL"},
        {19, "DE VRIES"},
        {20, "MAGNUSSEN"},
        {22, "TSUNODA"},
        {23, "ALBON"},
        {24, "ZHOU"},
        {27, "HULKENBERG"},
        {28, "PALOU"},
        {31, "OCON"},
        {39, "SHWARTZMAN"},
        {40, "LAWSON"},
        {44, "HAMILTON"},
        {45, "SARGEANT"},
        {47, "SCHUMACHER"},
        {51, "FITTIPALDI"},
        {55, "SAINZ"},
        {63, "RUSSELL"},
        {77, "BOTTAS"},
        {82, "DOOHAN"},
        {88, "KUBICA"},
        {98, "POURCHAIRE"},
        {99, "GIOVINAZZI"}
        }

    ''' <summary>
    ''' Team names for the same fallback, keyed by car number; unknown numbers get "UNKNOWN TEAM".
    ''' </summary>
    Public Shared TeamNames As New Dictionary(Of Integer, String) From {
        {1, "Red Bull Racing"},
        {3, "McLaren"},
        {4, "McLaren"},
        {5, "Aston Martin"},
        {6, "Williams"},
        {10, "AlphaTauri"},
        {11, "Red Bull Racing"},
        {14, "Alpine"},
        {16, "Ferrari"},
        {18, "Aston Martin"},
        {19, "Mercedes"},
        {20, "Haas F1 Team"},
        {22, "AlphaTauri"},
        {23, "Williams"},
        {24, "Alfa Romeo Racing"},
        {27, "Aston Martin"},
        {28, "McLaren"},
        {31, "Alpine"},
        {39, "Ferrari"},
        {40, "AlphaTauri"},
        {44, "Mercedes"},
        {45, "Williams"},
        {47, "Haas F1 Team"},
        {51, "Haas F1 Team"},
        {55, "Ferrari"},
        {63, "Mercedes"},
        {77, "Alfa Romeo Racing"},
        {82, "Alpine"},
        {88, "Alfa Romeo Racing"},
        {98, "Alfa Romeo Racing"},
        {99, "Haas F1 Team"}
        }

    ''' <summary>
    ''' Connection start and end need no change to parser state.
    ''' </summary>
    Public Sub HandleSocketConnectionMade() Implements ISignalrMessageParser.HandleSocketConnectionMade


    End Sub

    Public Sub HandleSocketConnectionEnded() Implements ISignalrMessageParser.HandleSocketConnectionEnded

    End Sub

    Public Function ProcessWebSocketData(topic As String, data As Object) As BaseTimingMessage() Implements ISignalrMessageParser.ProcessWebSocketData
        ' SignalrCommunicationInterface hands over "time|hub|method|[json]": the method is the
        ' topic and the one object in the brackets its data.
        Dim lLine As String() = If(TypeOf data Is String, CStr(data).Split({"|"c}, 4), New String() {})
        ' Without the four-part shape, topic and data pass through unchanged. With it, dates stay
        ' as strings so ReadMessage sees the original timestamp text, and First takes the one
        ' argument in the array.
        If lLine.Length = 4 Then topic = lLine(2) : data = JsonConvert.DeserializeObject(Of JArray)(lLine(3), New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None}).First
        Dim subMessages As New List(Of BaseTimingMessage)
        ' The receipt time in UTC becomes the message time for live frames.
        Dim messageTime As DateTime = DateTime.UtcNow
        Dim serializedMessage As JObject
        ' Topic, payload text and receipt time, in the order SplitBaseMessage reads back from a
        ' replay line.
        Dim rawMessage As String() = {topic, "", SerializeDate(messageTime)}

        ' ".z" topics carry a base64 string of deflated JSON. The raw line keeps the compressed
        ' string; only the parsed object is decompressed.
        If topic.Contains(".z") Then
            rawMessage(1) = CStr(data)
            subMessages.Add(New RawTextMessage(JsonConvert.SerializeObject(rawMessage)))
            ' Errors from decompression are not caught here; only the JSON parse below is.
            Dim fixedMessage As String = FixJson(DeserializeMessage(data))
            Try
                serializedMessage = JsonConvert.DeserializeObject(Of JObject)(fixedMessage, New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None})
            Catch ex As Exception
                ' An unparseable payload still yields its raw line, so recordings keep every
                ' frame.
                Return subMessages.ToArray
            End Try
        Else
            ' data must already be a JObject here; the late-bound assignment fails for other
            ' types.
            serializedMessage = data
            rawMessage(1) = JsonConvert.SerializeObject(serializedMessage, New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None})
            ' Built by hand with a space after each comma. SplitBaseMessage skips that one
            ' character when it reads the payload back.
            subMessages.Add(New RawTextMessage($"[""{rawMessage(0)}"", {rawMessage(1)}, ""{rawMessage(2)}""]"))
        End If

        Dim readMessageArray = ReadMessage(topic, serializedMessage, messageTime)
        If Not readMessageArray Is Nothing Then subMessages.AddRange(readMessageArray)

        Return subMessages.ToArray
    End Function

    ''' <summary>
    ''' Reads a recorded replay file, one message per line, and returns each raw line followed by
    ''' the timing messages parsed from it, in file order.
    ''' </summary>
    Function ParseFile(aFilePath As String) As BaseTimingMessage() Implements ITextReplayTSMessageParser.ParseFile
        Dim subMessages As New List(Of BaseTimingMessage)

        Dim rawMessages As String() = File.ReadAllLines(aFilePath, MsgStringEncoding)

        ' The name after the last backslash is split at its first hyphen. "Race-Some Event.txt"
        ' gives session "Race" and event "Some Event", each used only while still empty.
        Dim fileName As String() = (aFilePath.Substring(aFilePath.LastIndexOf("\") + 1)).Split({"-"c}, 2)
        If fileName.Length > 1 Then
            If SessionName = "" Then SessionName = fileName(0)
            If EventName = "" Then EventName = fileName(1).Split({"."c}, 2)(0)
        End If

        For Each aMessage In rawMessages
            ' Added before parsing, so lines that fail later still appear in the output.
            subMessages.Add(New RawTextMessage(aMessage))
            ' Nothing comes back when the line has no comma after the payload; such lines keep
            ' only their raw message.
            Dim splitMessage As String() = SplitBaseMessage(aMessage)
            If splitMessage IsNot Nothing Then
                Dim topic = splitMessage(0)
                ' Parsed in the invariant culture, with any offset adjusted to UTC.
                Dim messageDate As DateTime = DateTime.Parse(splitMessage(2), System.Globalization.CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal)
                Dim messageString As String
                If topic.Contains(".z") Then
                    ' Booleans are lowercased, but unlike the live path single quotes are left
                    ' alone here.
                    messageString = FixJson(DeserializeMessage(splitMessage(1)), False)
                Else
                    messageString = FixJson(splitMessage(1), False)
                End If

                Dim serializedMessage As JObject
                Try
                    serializedMessage = JsonConvert.DeserializeObject(Of JObject)(messageString, New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None})
                Catch ex As Exception
                    Continue For
                    'something with all the "match".z files fails, but I assume these are not important.
                End Try

                Dim readMessageArray = ReadMessage(topic, serializedMessage, messageDate, aMessage)
                If Not readMessageArray Is Nothing Then subMessages.AddRange(readMessageArray)
            End If

        Next

        Return subMessages.ToArray
    End Function

    ''' <summary>
    ''' Dispatches one parsed payload by topic. messageTime is reduced to seconds since midnight,
    ''' which every processor uses both as the absolute time and, minus SessionStartTime, as the
    ''' session time. Topics with no case produce nothing beyond the one-time hardcoded info.
    ''' </summary>
    Private Function ReadMessage(topic As String, messageData As JObject, messageTime As DateTime, Optional aMessage As String = "") As BaseTimingMessage()
        Dim subMessages As New List(Of BaseTimingMessage)
        Dim timeOfDay As Double = messageTime.TimeOfDay.TotalSeconds

        ' Runs once per instance in live mode, so consumers have a session and track before the
        ' first real message; archive replays skip it.
        If DefinedTrackYet = False AndAlso IsArchiveReplay = False Then ''Normally this should be handled outside of this class
            DefinedTrackYet = True
            subMessages.AddRange(ProcessHardcodedSessionInfo(messageTime))
        End If

        Select Case topic
            Case "DriverList"
                subMessages.AddRange(ProcessEntryMessage(messageData, timeOfDay))
            Case "SessionInfo"
                subMessages.AddRange(ProcessSessionInfo(messageData, timeOfDay))
            Case "SessionData"
                subMessages.AddRange(ProcessSessionData(messageData, timeOfDay))
            Case "SessionStatus"
                subMessages.AddRange(ProcessSessionStatus(messageData, timeOfDay))
            Case "TimingData"
                subMessages.AddRange(ProcessTimingData(messageData, timeOfDay))
            Case "TimingAppData"
                subMessages.AddRange(ProcessTimingAppData(messageData, timeOfDay))
            Case "CarData.z"
                subMessages.AddRange(ProcessCarData(messageData, timeOfDay))
            Case "Position.z"
                'Even though the signalr socket is default, specificly telling it it's Position.z gets a heartbeat
                subMessages.AddRange(ProcessPositionData(messageData, timeOfDay))
            Case "TrackStatus"
                ' While UseRCMForStatus is True this topic returns early, leaving race control
                ' messages as the only source of flags.
                If Not UseRCMForStatus = False Then Return subMessages.ToArray
                subMessages.AddRange(ProcessTrackStatus(messageData, timeOfDay))
            Case "RaceControlMessages"
                subMessages.AddRange(ProcessRaceControlMessage(messageData, timeOfDay))
            Case "Heartbeat"
                ' A heartbeat topic only advances the clock: it repeats the current track status
                ' at the session-relative time.
                subMessages.AddRange({New HeartbeatMessage(TrackStatus, -1, -1, timeOfDay - SessionStartTime, timeOfDay)})
        End Select

        Return subMessages.ToArray
    End Function


    ''' <summary>
    ''' Decodes the base64 text, inflates it as raw deflate data with no gzip header, and reads the
    ''' result as UTF-8 JSON text. Invalid base64 throws FormatException to the caller.
    ''' </summary>
    Private Function DeserializeMessage(encoded As String) As String
        Dim gZipBuffer() As Byte = Convert.FromBase64String(encoded)
        Dim memStream As New IO.MemoryStream(gZipBuffer)
        Dim decompressedStream As New IO.Compression.DeflateStream(memStream, CompressionMode.Decompress)
        Dim destinationString As New IO.MemoryStream
        decompressedStream.CopyTo(destinationString)
        Dim decompressedBuffer() As Byte = destinationString.ToArray
        Return System.Text.UTF8Encoding.UTF8.GetString(decompressedBuffer)
    End Function


    ''' <summary>
    ''' The live timing hub and the topics ReadMessage handles.
    ''' </summary>
    Public Function GetExpectedMethodsPerHub() As Dictionary(Of String, String()) Implements ISignalrMessageParser.GetExpectedMethodsPerHub
        ' Must list the same topic names as the Select Case in ReadMessage. A non-".z" topic
        ' subscribed here without a case there yields only its raw text.
        Return New Dictionary(Of String, String()) From {
            {"Streaming", {"DriverList", "SessionInfo", "SessionData", "SessionStatus", "TimingData", "TimingAppData", "CarData.z", "Position.z", "TrackStatus", "RaceControlMessages", "Heartbeat"}}}
    End Function

    ''' <summary>
    ''' No messages are needed before the stream starts; callers get Nothing, not an empty array.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements ISignalrMessageParser.GetInitializationMessages
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the index of the first real crossing: a BasicTimeCrossingMessage, a
    ''' SpeedTrapCrossingMessage, or an AdvSectorTimeLineCrossing with positive session time. Sector
    ''' crossings at session time 0 or less do not count. Returns Count when there is none.
    ''' </summary>
    Function FastForwardToBeginningOfSession(completeMessageList As List(Of BaseTimingMessage)) As Integer Implements ITextReplayTSMessageParser.FastForwardToBeginningOfSession
        Dim i As Integer = 0
        While i < completeMessageList.Count AndAlso Not TypeOf completeMessageList(i) Is BasicTimeCrossingMessage AndAlso
            Not (TypeOf completeMessageList(i) Is AdvSectorTimeLineCrossing AndAlso DirectCast(completeMessageList(i), AdvSectorTimeLineCrossing).SessionTime > 0) AndAlso
            Not TypeOf completeMessageList(i) Is SpeedTrapCrossingMessage
            i += 1
        End While

        Return i
    End Function

    ''' <summary>
    ''' Live frames use the full repair, which also turns single quotes into double quotes.
    ''' </summary>
    Private Function FixJson(message As String) As String
        Return FixJson(message, True)
    End Function

    ''' <summary>
    ''' Plain text replacement: capitalised True and False become JSON's true and false. When
    ''' replaceSingleQuote is set, every single quote also becomes a double quote.
    ''' </summary>
    Private Function FixJson(message As String, replaceSingleQuote As Boolean) As String
        Dim fixedString As String
        If replaceSingleQuote Then
            fixedString = message.Replace("'", """").Replace("True", "true").Replace("False", "false")
        Else
            fixedString = message.Replace("True", "true").Replace("False", "false")
        End If

        Return fixedString
    End Function

    ''' <summary>
    ''' Emits a fixed set of messages before the real data: a heartbeat at session time 0, the
    ''' event, a practice-typed session named after SessionName, a three-sector track and a closing
    ''' heartbeat.
    ''' </summary>
    Public Function ProcessHardcodedSessionInfo(messageTime As DateTime) As BaseTimingMessage()
        Dim subMessages As New List(Of BaseTimingMessage)
        Dim timeOfDay As Double = messageTime.TimeOfDay.TotalSeconds

        subMessages.Add(New HeartbeatMessage(TrackStatus, -1, -1, 0, timeOfDay))
        ' Stamped with the local clock, not the message time.
        subMessages.Add(New EventMessage(EventName, DateTime.Now))
        subMessages.Add(New SessionInfoMessage(SessionName, SessionName, eSessionType.Practice, Me, messageTime))

        ' ProcessTrackMessage reads the second element as a length in miles.
        subMessages.AddRange(ProcessTrackMessage("", {EventName, "3.63"}))

        subMessages.Add(New HeartbeatMessage(TrackStatus, -1, -1, 0, timeOfDay))

        Return subMessages.ToArray
    End Function

    ''' <summary>
    ''' A message holding Meeting renames the event and session and fixes the start time from
    ''' StartDate and GmtOffset. With or without it, the hardcoded session and track are sent again
    ''' at SessionStartDateTime, so they carry the new names.
    ''' </summary>
    Function ProcessSessionInfo(message As JObject, timeOfDay As Double) As BaseTimingMessage()
        Dim subMessages As New List(Of BaseTimingMessage)
        Dim meeting As New JObject


        If message.TryGetValue("Meeting", meeting) Then
            EventName = meeting("Name")
            SessionName = message("Name")

            StartSessionFromInfo(message)

            ' Sent at session time 0 with the new start as its time of day, marking the start for
            ' consumers.
            subMessages.Add(New HeartbeatMessage(TrackStatus, -1, -1, 0, SessionStartTime))
        End If

        subMessages.AddRange(ProcessHardcodedSessionInfo(SessionStartDateTime))
        Return subMessages.ToArray
    End Function

    ''' <summary>
    ''' Maps numeric status codes to TrackStatus and reports the result in a heartbeat. An unknown
    ''' code keeps the old status but still sends the heartbeat. Only the flag time set by this call
    ''' is non-zero: code "5", for example, gives a red-flag time and zeros for the other two.
    ''' </summary>
    Function ProcessTrackStatus(message As JObject, timeOfDay As Double) As BaseTimingMessage()
        Dim subMessages As New List(Of BaseTimingMessage)
        Dim message_time As Double = timeOfDay - SessionStartTime
        Dim greenFlagTime As Double
        Dim yellowFlagTime As Double
        Dim redFlagTime As Double

        Dim flagEvent As String = message("Status")

        ' A message without Status changes nothing and sends nothing.
        If flagEvent Is Nothing Then
            Return subMessages.ToArray
        End If

        Select Case flagEvent
            Case "1" 'Track is clear
                TrackStatus = eTrackStatus.Green
                greenFlagTime = message_time
                ' A clear track sends the closing SafetyCarMessage (True, True) once, for a safety
                ' car opened earlier by code "4".
                If IsSafetyCarOut Then
                    subMessages.Add(New SafetyCarMessage("Safety Car", "", message_time, timeOfDay, True, True))
                    IsSafetyCarOut = False
                End If

            Case "2" ' Yellow flag somewhere.
                TrackStatus = eTrackStatus.YellowTrack
                yellowFlagTime = message_time
            ' Code "4" opens a deployment: yellow track, plus a SafetyCarMessage with both flags
            ' False, remembered in IsSafetyCarOut.
            Case "4"
                TrackStatus = eTrackStatus.YellowTrack
                yellowFlagTime = message_time
                subMessages.Add(New SafetyCarMessage("Safety Car", "", message_time, timeOfDay, False, False))
                IsSafetyCarOut = True
            Case "5" 'Red Flag.
                TrackStatus = eTrackStatus.RedFlag
                redFlagTime = message_time
            Case "6"
                TrackStatus = eTrackStatus.VSC 'VSC/FCY
                yellowFlagTime = message_time
            Case "7"
                TrackStatus = eTrackStatus.Green
                greenFlagTime = message_time
        End Select
        subMessages.Add(New HeartbeatMessage(TrackStatus, -1, -1, message_time, timeOfDay, greenFlagTime, yellowFlagTime, redFlagTime))

        Return subMessages.ToArray

    End Function

    ''' <summary>
    ''' Handles each entry under Messages in order. Each entry changes TrackStatus by its category
    ''' and sends its text plus one heartbeat. All entries of one frame share the same session time,
    ''' which stays 0 until a start time is known.
    ''' </summary>
    Function ProcessRaceControlMessage(message As JObject, timeOfDay As Double) As BaseTimingMessage()
        Dim subMessages As New List(Of BaseTimingMessage)

        Dim messages = GetJObject("Messages", message)
        If messages Is Nothing Then
            Return subMessages.ToArray
        End If

        For Each rcm As JProperty In messages.Properties
            Dim message_id = rcm.Name 'Not sure a message ID is sent
            Dim message_json = DirectCast(rcm.Value, JObject)
            Dim session_time As Double
            If SessionStartTime > 0 Then
                session_time = timeOfDay - SessionStartTime
            Else
                session_time = 0
            End If
            ' Message and Category are optional; a missing one gives Nothing, which matches no
            ' case below.
            Dim cleartext_message As String = If(message_json.ContainsKey("Message"), message_json("Message"), Nothing)
            Dim flagTime As Double = 0
            Dim yellowFlagTime As Double = 0
            Dim redFlagTime As Double = 0
            Dim flagEvent As String = If(message_json.ContainsKey("Category"), message_json("Category"), Nothing)

            Select Case flagEvent
                Case "Flag"
                    ' Flag messages name the flag and its Scope; only the Sector and Track scopes
                    ' are told apart.
                    Dim flagType As String = message_json("Flag")
                    Dim flagSource As String = message_json("Scope")

                    Select Case flagType
                        Case "RED" 'Red Flag.
                            TrackStatus = eTrackStatus.RedFlag
                            redFlagTime = session_time
                        Case "DOUBLE YELLOW" ' Yellow flag somewhere.
                            ' A sector yellow sets the overall status to YellowSector and reports
                            ' the sector separately; any other scope is treated as the whole
                            ' track.
                            If flagSource = "Sector" Then
                                TrackStatus = eTrackStatus.YellowSector
                                subMessages.Add(New TrackSectorStatusMessage(message_json("Sector"), TrackStatus, session_time))
                            Else
                                TrackStatus = eTrackStatus.YellowTrack
                            End If
                        Case "YELLOW" ' Yellow flag somewhere.
                            If flagSource = "Sector" Then
                                TrackStatus = eTrackStatus.YellowSector
                                subMessages.Add(New TrackSectorStatusMessage(message_json("Sector"), TrackStatus, session_time))
                            Else
                                TrackStatus = eTrackStatus.YellowTrack
                            End If
                        ' A sector going green is reported for that sector only and does not reset
                        ' the overall status. Only a Track-scoped green or clear does, and it also
                        ' ends a safety car that IsSafetyCarOut shows as out.
                        Case "GREEN", "CLEAR" 'Track is clear, green, or a sector is it clear
                            If flagSource = "Sector" Then
                                subMessages.Add(New TrackSectorStatusMessage(message_json("Sector"), eTrackStatus.Green, session_time))
                            ElseIf flagSource = "Track" Then
                                TrackStatus = eTrackStatus.Green
                                flagTime = session_time
                                If IsSafetyCarOut Then
                                    subMessages.Add(New SafetyCarMessage("Safety Car", "", session_time, timeOfDay, True, True))
                                    IsSafetyCarOut = False
                                End If
                            End If
                    End Select
                ' Only a DEPLOYED status acts here; other Status values change nothing.
                Case "SafetyCar"
                    Dim scReportedState = message_json("Status")
                    Dim scMode = message_json("Mode")

                    If scMode = "SAFETY CAR" Then
                        If scReportedState = "DEPLOYED" Then
                            TrackStatus = eTrackStatus.YellowTrack
                            yellowFlagTime = session_time
                            subMessages.Add(New SafetyCarMessage("Safety Car", "", session_time, timeOfDay, False, False))
                            IsSafetyCarOut = True
                        End If
                    ElseIf scMode = "VIRTUAL SAFETY CAR" Then
                        If scReportedState = "DEPLOYED" Then
                            ' A virtual safety car sets VSC but, unlike a full safety car, sends
                            ' no SafetyCarMessage and leaves IsSafetyCarOut unchanged.
                            TrackStatus = eTrackStatus.VSC 'VSC / FCY
                            yellowFlagTime = session_time
                        End If
                    End If

            End Select

            ' Text is forwarded for every category, including ones with no case above.
            If cleartext_message IsNot Nothing AndAlso cleartext_message.Length > 0 Then
                subMessages.Add(New GeneralRaceControlMessage(cleartext_message, session_time))
            End If

            ' One heartbeat per entry carries the status after that entry, with only the flag time
            ' it set being non-zero.
            subMessages.Add(New HeartbeatMessage(TrackStatus, -1, -1, session_time, timeOfDay, flagTime, yellowFlagTime, redFlagTime))

        Next

        Return subMessages.ToArray
    End Function

    ''' <summary>
    ''' splitMessage holds the track name and its length in miles as text.
    ''' </summary>
    Public Function ProcessTrackMessage(aMessage As String, splitMessage() As String) As BaseTimingMessage()
        Dim trackName As String = splitMessage(0)

        Dim trackLengthMiles As Double = splitMessage(1)
        Dim trackRecord As BaseTimingMessage = (CreateDefault3SectorTrack(trackName, trackLengthMiles))
        Return {trackRecord}
    End Function

    ''' <summary>
    ''' Builds a track of three equal sectors, each a third of the length converted to meters, with
    ''' no intermediates, lap portions or speed traps.
    ''' </summary>
    Private Function CreateDefault3SectorTrack(trackName As String, trackLengthMiles As Double) As AdvTrackInformationMessage
        Dim trackLengthMeters As Double = CalculationHelpers.ConvertMilesToMeters(trackLengthMiles)

        ' The line names rotate through "2", "0" and "1", the sector keys ProcessTimingData
        ' receives; there, crossing "2" completes a lap.
        Dim sector1 As New SectorInfo("S1", "2", "0", trackLengthMeters / 3, True, True)
        Dim sector2 As New SectorInfo("S2", "0", "1", trackLengthMeters / 3, True, True)
        Dim sector3 As New SectorInfo("S3", "1", "2", trackLengthMeters / 3, True, True)

        Dim sectors As New List(Of SectorInfo) From {sector1, sector2, sector3}

        Dim intermediates As New List(Of SectorInfo)

        Dim lapPortions As New List(Of SectorInfo)

        Dim speedTraps As New List(Of SpeedTrapInfo)

        Return New AdvTrackInformationMessage(sectors, intermediates, lapPortions, speedTraps, New List(Of SectorInfo), trackName, trackLengthMeters, 1, "1", False)
    End Function

    ''' <summary>
    ''' Emits, in this order, a heartbeat at the current session time, the class, the competitor and
    ''' the driver. The car number fills both number arguments of the competitor, the team fills
    ''' both team arguments, and the category is a fixed string.
    ''' </summary>
    Public Function BuildEntryMessages(number As Integer, firstName As String, lastName As String, team As String, timeOfDay As Double) As BaseTimingMessage()
        Dim entryMessage As List(Of BaseTimingMessage) = New List(Of BaseTimingMessage)
        Dim category As String = "F1"
        Dim source As String = "F1"
        Dim competitorMessage As CompetitorMessage = New CompetitorMessage(number, number, 1, 10, category, team, team)
        Dim classMessage As ClassInformationMessage = New ClassInformationMessage(category, category)
        Dim driverMessage As DriverMessage = New DriverMessage(firstName, lastName, number, True)
        entryMessage.Add(New HeartbeatMessage(TrackStatus, -1, -1, timeOfDay - SessionStartTime, timeOfDay))
        entryMessage.Add(classMessage)
        entryMessage.Add(competitorMessage)
        entryMessage.Add(driverMessage)

        Return entryMessage.ToArray
    End Function

    ''' <summary>
    ''' Enters each car of a DriverList frame once names are known. Partial updates that carry
    ''' neither LastName nor FullName are ignored.
    ''' </summary>
    Public Function ProcessEntryMessage(message As JObject, timeOfDay As Double) As BaseTimingMessage()
        Dim subMessages As New List(Of BaseTimingMessage)
        Dim message_time As Double = timeOfDay - SessionStartTime

        For Each car As JProperty In message.Properties
            ' Keys must be numeric car numbers; Integer.Parse throws otherwise.
            Dim car_number As Integer = Integer.Parse(car.Name)
            Dim car_details As JObject = car.Value
            Dim firstName As String
            Dim lastName As String

            If car_details("LastName") Is Nothing And car_details("FullName") Is Nothing Then
                Continue For
            End If

            ' Because And binds tighter than Or, this skips a new car once 20 are entered, and any
            ' car already entered with a True flag. A False entry from position data may still be
            ' replaced.
            If DriversEntered.Count >= 20 AndAlso Not DriversEntered.Keys.Contains(car_number) Or DriversEntered.Keys.Contains(car_number) AndAlso DriversEntered(car_number) = True Then
                Continue For
            End If

            ' A missing team gives "".
            Dim teamName As String = If(car_details("TeamName"), "")

            If Not car_details("FirstName") Is Nothing And Not car_details("LastName") Is Nothing Then
                firstName = car_details("FirstName")
                lastName = car_details("LastName")
            Else
                Dim fullName As String = car_details("FullName")
                ' Without separate fields, FullName is split at its first space, and with no space
                ' both names get the whole string. When the first part is all capitals it is taken
                ' as the surname: "ABC Def" becomes first name "Def" and last name "ABC". A first
                ' part containing a hyphen is not swapped, since Char.IsUpper is false for it.
                firstName = fullName?.Split({" "c}, 2)?.First
                lastName = fullName?.Split({" "c}, 2)?.Last
                If firstName IsNot Nothing Then
                    If firstName.All(Function(c As Char) Char.IsUpper(c)) Then
                        Dim swappedName As String = lastName
                        lastName = firstName
                        firstName = swappedName
                    End If
                End If
            End If

            ' Last names are upper case in every entry, matching the fallback table.
            lastName = lastName?.ToUpper()

            ' An entry is built when replaying an archive, when both names are known, or when the
            ' car is new. A live update with a missing name for a known car is skipped.
            If Not IsArchiveReplay = False OrElse Not (firstName Is Nothing Or lastName Is Nothing) OrElse Not DriversEntered.Keys.Contains(car_number) Then

                subMessages.AddRange(BuildEntryMessages(car_number, firstName, lastName, teamName, timeOfDay))
                ' Re-entering a car resets its lap count to 0.
                DriversEntered(car_number) = teamName IsNot Nothing
                LapsCompleted(car_number) = 0
            End If
        Next

        Return subMessages.ToArray

    End Function

    ''' <summary>
    ''' Takes the session start from the first "Started" entry in StatusSeries, using that entry's
    ''' own Utc time rather than the frame time. UseSessionData then silences SessionStatus, and
    ''' HasSessionStarted makes later Started entries no-ops.
    ''' </summary>
    Public Function ProcessSessionData(message As JObject, timeOfDay As Double) As BaseTimingMessage()
        UseSessionData = True

        Dim subMessages As New List(Of BaseTimingMessage)
        Dim message_time As Double = timeOfDay - SessionStartTime

        Dim statusSeries = GetJObject("StatusSeries", message)
        If statusSeries Is Nothing Then
            Return subMessages.ToArray
        End If
        For Each status As JProperty In statusSeries.Properties
            Dim timer = status.Name
            Dim data As JToken = status.Value
            Dim utcTime = data("Utc")
            Dim time As DateTime = DateTime.Parse(utcTime, System.Globalization.CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal)
            Dim sessionState As String = data("SessionStatus")
            If Not sessionState Is Nothing AndAlso sessionState = "Started" AndAlso HasSessionStarted = False Then
                SessionStartDateTime = time
                ' The new start becomes the heartbeat's time of day, at session time 0.
                Dim hb As New HeartbeatMessage(TrackStatus, -1, -1, 0, SessionStartTime)
                subMessages.Add(hb)
                HasSessionStarted = True
            End If
        Next

        Return subMessages.ToArray
    End Function

    ''' <summary>
    ''' Fallback start detection for streams without SessionData. It keeps the date of
    ''' SessionStartDateTime and replaces the time of day with the frame's: a frame at 50400 seconds
    ''' gives a start of 14:00:00 on that date.
    ''' </summary>
    Public Function ProcessSessionStatus(message As JObject, timeOfDay As Double) As BaseTimingMessage()
        Dim subMessages As New List(Of BaseTimingMessage)

        If UseSessionData Then
            'SessionData section should be more up to date
            Return subMessages.ToArray
        End If

        Dim status As String = message("Status")
        If Not status Is Nothing AndAlso status = "Started" AndAlso HasSessionStarted = False Then

            'Set it to the start of the day, and then add the time this message got sent
            SessionStartDateTime = New DateTime(SessionStartDateTime.Year, SessionStartDateTime.Month, SessionStartDateTime.Day, 0, 0, 0, 0)
            SessionStartDateTime = SessionStartDateTime.AddSeconds(timeOfDay)

            Dim hb As New HeartbeatMessage(TrackStatus, -1, -1, 0, SessionStartTime)
            subMessages.Add(hb)
            HasSessionStarted = True

        End If
        Return subMessages.ToArray
    End Function

    ''' <summary>
    ''' Turns TimingData lines for entered cars into sector crossings, lap-end crossings, pit events
    ''' and lap-count updates; other cars are ignored entirely. Each emitted event is preceded by a
    ''' heartbeat at the same session time.
    ''' </summary>
    Public Function ProcessTimingData(message As JObject, timeOfDay As Double) As BaseTimingMessage()
        Dim subMessages As New List(Of BaseTimingMessage)
        Dim message_time As Double = timeOfDay - SessionStartTime
        Dim lines = GetJObject("Lines", message)
        If lines Is Nothing Then
            Return subMessages.ToArray
        End If
        For Each car As JProperty In lines.Properties
            ' CInt throws on non-numeric keys.
            Dim car_number As Integer = CInt(car.Name)
            Dim car_values As JObject = car.Value

            If DriversEntered.Keys.Contains(car_number) Then
                For Each item As JProperty In car_values.Properties

                    Select Case item.Name
                        Case "Sectors"
                            ' Sectors arrive either as an object keyed by sector index or as an
                            ' array; only the object form is read.
                            If Not item.Value.GetType = GetType(JArray) Then
                                Dim eventData As JObject = item.Value
                                For Each line As JProperty In eventData.Properties
                                    Dim lineName = line.Name
                                    Dim sectorData As JObject = line.Value
                                    If sectorData.ContainsKey("Value") Then
                                        ' An empty Value gives no crossing.
                                        If sectorData.Value(Of String)("Value").Length > 0 Then
                                            ' With LapsCompleted at 5, a frame with NumberOfLaps 6
                                            ' passes, and its sector "2" raises LapsCompleted to
                                            ' 6, so a resent frame with NumberOfLaps 6 adds
                                            ' nothing. Frames without NumberOfLaps always pass.
                                            If Not car_values.ContainsKey("NumberOfLaps") OrElse CInt(car_values("NumberOfLaps")) > LapsCompleted(car_number) Then 'If there's two laps lost, this fixes that.
                                                Dim timeSpan As Double = sectorData("Value")
                                                Dim intLine As New AdvSectorTimeLineCrossing(car_number, lineName, timeOfDay, timeSpan, lineName = "2", message_time, False)
                                                subMessages.Add(New HeartbeatMessage(TrackStatus, -1, -1, message_time, timeOfDay))
                                                subMessages.Add(intLine)
                                                If lineName = "2" Then
                                                    ' The lap-end crossing carries Double.MaxValue in
                                                    ' place of a lap time, since none is read here.
                                                    Dim slt As New BasicTimeCrossingMessage(car_number, Double.MaxValue, message_time, False, False)
                                                    subMessages.Add(slt)
                                                    Dim nol = car_values("NumberOfLaps")
                                                    ' The lookup finds its key because DriversEntered
                                                    ' and LapsCompleted are always written together.
                                                    If Not nol Is Nothing Then LapsCompleted(car_number) = nol
                                                End If

                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        Case "Speeds"
                            Dim eventData As JObject = item.Value
                            For Each line As JProperty In eventData.Properties
                                Dim lineName = line.Name
                            Next
                        Case "NumberOfPitStops"
                            ' Any change in the pit-stop count is taken as a pit entry; the
                            ' count's value is not checked.
                            Dim pit_in As New PitInMessage(car_number, message_time, -1)
                            subMessages.Add(New HeartbeatMessage(TrackStatus, -1, -1, message_time, timeOfDay))
                            subMessages.Add(pit_in)
                        Case "PitOut"
                            ' Only a PitOut whose text is "True" counts.
                            If item.Value = "True" Then
                                Dim pit_out As New PitOutMessage(car_number, message_time, -1, -1)
                                subMessages.Add(New HeartbeatMessage(TrackStatus, -1, -1, message_time, timeOfDay))
                                subMessages.Add(pit_out)
                                ' Leaving the pit can also report a completed lap: a NumberOfLaps
                                ' above LapsCompleted yields a LaptimeResultsUpdateMessage and
                                ' raises the count.
                                If car_values.ContainsKey("NumberOfLaps") Then
                                    Dim nol As Integer = car_values("NumberOfLaps")
                                    If nol > LapsCompleted(car_number) Then
                                        subMessages.Add(New LaptimeResultsUpdateMessage(car_number, nol, -1, -1, -1, message_time))
                                        LapsCompleted(car_number) = nol
                                    End If
                                End If
                            End If
                        Case "GapToLeader"
                    End Select
                Next

            End If

        Next

        Return subMessages.ToArray
    End Function

    ''' <summary>
    ''' Reports tyre stints for each car in Lines. Unlike TimingData, cars are not checked against
    ''' DriversEntered, and the car number stays as text.
    ''' </summary>
    Public Function ProcessTimingAppData(message As JObject, timeOfDay As Double) As BaseTimingMessage()
        Dim subMessages As New List(Of BaseTimingMessage)
        Dim message_time As Double = timeOfDay - SessionStartTime
        Dim lines = GetJObject("Lines", message)
        If lines Is Nothing Then
            Return subMessages.ToArray
        End If
        For Each car As JProperty In lines.Properties
            Dim car_number As String = car.Name
            Dim car_values As JObject = car.Value

            For Each item As JProperty In car_values.Properties

                Select Case item.Name
                    Case "Stints"
                        ' Continue For here moves on to the car's next property.
                        If item.Value.Count = 0 Then Continue For
                        Dim stint_data As JObject
                        Try      ' Sometimes stints is a dict, aims to fix 2774
                            stint_data = item.Value
                        Catch ex As InvalidCastException
                            Dim eventData As JArray = item.Value
                            ' Assigning an array to a JObject throws InvalidCastException, so the
                            ' array form is rebuilt as an object keyed "0", "1" and so on by
                            ' position. Both forms then run through the same loop.
                            stint_data = New JObject(eventData.Select(Function(s, i) New JProperty(i.ToString, s)))
                        End Try

                        For Each stint As JProperty In stint_data.Properties()
                            Dim stintNumber = stint.Name

                            Dim stintData As JObject = stint.Value

                            ' Stint updates without Compound give no message.
                            If Not stintData("Compound") Is Nothing Then
                                ' The tyre name is the compound's first letter in upper case.
                                Dim name As String = CStr(stintData("Compound")).ToUpper.First
                                Dim newTyres As Boolean = stintData("New") = "true"
                                Dim tyresNotChanged As Boolean = stintData("TyresNotChanged") <> "0"
                                ' A missing TotalLaps counts as 0.
                                Dim lapsOnTyre As Integer? = stintData("TotalLaps")
                                If lapsOnTyre Is Nothing Then
                                    lapsOnTyre = 0
                                End If

                                Dim st As New StintTyre(name, name, newTyres, lapsOnTyre)
                                ' The same tyre is used for all four wheels.
                                Dim sts As New StintTyreSet(st, st, st, st)
                                subMessages.Add(New HeartbeatMessage(TrackStatus, -1, -1, message_time, timeOfDay))
                                subMessages.Add(New StintTyresMessage(car_number, sts))
                            End If
                        Next

                End Select
            Next

        Next

        Return subMessages.ToArray
    End Function

    ''' <summary>
    ''' Emits one CarGpsPointMessage per car per sample, stamped with each sample's own Utc time
    ''' rather than the frame time.
    ''' </summary>
    Public Function ProcessCarData(message As JObject, timeOfDay As Double) As BaseTimingMessage()
        Dim subMessages As New List(Of BaseTimingMessage)

        Dim entries As JArray = GetJArray("Entries", message)
        If entries Is Nothing Then
            Return subMessages.ToArray
        End If

        For Each entry As JObject In entries
            Dim utcDateTime As DateTime = DateTime.Parse(entry("Utc"), System.Globalization.CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal)
            timeOfDay = utcDateTime.TimeOfDay.TotalSeconds
            Dim sessionTime As Integer
            If SessionStartTime > 0 Then sessionTime = timeOfDay - SessionStartTime

            Dim cars As JObject = GetJObject("Cars", entry)
            If cars Is Nothing Then
                Continue For
            End If
            For Each car As JProperty In cars.Properties

                Dim car_number As Integer = CInt(car.Name)
                Dim car_values As JObject = GetJObject("Channels", car.Value)
                ' Channel "2" is rounded to an integer, then divided by 3.6 into speedMS: 180
                ' gives 50.
                Dim speedMS As Double = CInt(car_values("2")) / 3.6
                subMessages.Add(New CarGpsPointMessage(utcDateTime, car_number, 2, 2, speedMS, True, False, ""))

            Next
        Next

        Return subMessages.ToArray

    End Function

    ''' <summary>
    ''' Position frames produce no position messages here. They enter cars seen before DriverList,
    ''' using the static name and team tables.
    ''' </summary>
    Public Function ProcessPositionData(message As JObject, timeOfDay As Double) As BaseTimingMessage()
        Dim subMessages As New List(Of BaseTimingMessage)
        Dim message_time As Double = timeOfDay - SessionStartTime

        Dim positionsArray As JArray = GetJArray("Position", message)
        If positionsArray Is Nothing Then
            Return subMessages.ToArray
        End If
        For Each positions As JObject In positionsArray
            Dim timeString As JToken = positions("Timestamp")
            Dim entries As JObject = GetJObject("Entries", positions)
            If Not timeString Is Nothing Then
                ' Each sample's Timestamp replaces the time of day used for entries built from it.
                timeOfDay = DateTime.Parse(timeString, System.Globalization.CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal).TimeOfDay.TotalSeconds
                message_time = SessionStartTime
            End If

            If entries Is Nothing Then
                Continue For
            End If
            For Each position As JProperty In entries.Properties
                Dim car_number As Integer = CInt(position.Name)

                ' Only in live mode, and only while fewer than 20 cars are entered; archive
                ' replays rely on DriverList alone.
                If IsArchiveReplay = False AndAlso DriversEntered.Count < 20 AndAlso Not DriversEntered.Keys.Contains(car_number) Then
                    Dim firstName As String
                    Dim lastName As String

                    If DriverNames.ContainsKey(car_number) Then
                        lastName = DriverNames(car_number)
                    Else
                        lastName = "UNKNOWN"
                    End If

                    Dim teamName As String
                    If TeamNames.ContainsKey(car_number) Then
                        teamName = TeamNames(car_number)
                    Else
                        teamName = "UNKNOWN TEAM"
                    End If

                    subMessages.AddRange(BuildEntryMessages(car_number, "", lastName, teamName, timeOfDay))
                    ' False lets a later DriverList entry replace this one.
                    DriversEntered(car_number) = False
                    LapsCompleted(car_number) = 0

                End If

            Next
        Next

        Return subMessages.ToArray

    End Function

    ''' <summary>
    ''' Rebuilds a session's text replay from a remote archive. It reads the topic index, downloads
    ''' each topic stream, converts every line into the three-element array ParseFile reads, and
    ''' merges all topics in time order. When required topics are missing, it shows a message box
    ''' and returns Nothing.
    ''' </summary>
    Private Function LoadArchivedReplayText(sessionUrl As String) As List(Of String)
        ' Topics that must be present; TrackStatus is added when the race control messages hold no
        ' flags.
        Dim defaultNames As List(Of String) = New List(Of String) From {"DriverList", "SessionInfo", "TimingData", "TimingAppData", "Position.z", "RaceControlMessages"}
        ' Fallback stream file per topic, used when the index cannot be read or gives no path for
        ' a topic.
        Dim fileNameMap As New Dictionary(Of String, String) From {
                {"SessionInfo", "SessionInfo.jsonStream"},
                {"TrackStatus", "TrackStatus.jsonStream"},
                {"CarData.z", "CarData.z.jsonStream"},
                {"Position.z", "Position.z.jsonStream"},
                {"SessionStatus", "SessionStatus.jsonStream"},
                {"SessionData", "SessionData.jsonStream"},
                {"DriverList", "DriverList.jsonStream"},
                {"TimingData", "TimingData.jsonStream"},
                {"TimingAppData", "TimingAppData.jsonStream"},
                {"Heartbeat", "Heartbeat.jsonStream"},
                {"RaceControlMessages", "RaceControlMessages.jsonStream"}
            }
        Dim returnList As New List(Of String)

        'Retrieve list of topics + stream files if defined
        Dim streamFiles As Dictionary(Of String, String)
        Dim client As New System.Net.WebClient()
        Try
            ' sessionUrl is used as a plain prefix, so it must end with the separator that
            ' precedes "Index.json".
            Dim jsonManifest As String = client.DownloadString(sessionUrl & "Index.json")
            Dim feeds As JObject = JsonConvert.DeserializeObject(Of JObject)(FixJson(jsonManifest))

            Dim feedIndex As JObject = GetJObject("Feeds", feeds)
            If feedIndex Is Nothing Then
                ' A missing Feeds section goes to the same fallback as a download failure.
                Throw New Net.WebException
            End If

            ' Maps each topic to its StreamPath, or to "" when the feed has none.
            streamFiles = feedIndex.Properties().ToDictionary(Function(f) f.Name, Function(f) CStr(If(TypeOf f.Value Is JObject AndAlso DirectCast(f.Value, JObject).ContainsKey("StreamPath"), f.Value("StreamPath"), "")))
        Catch ex As System.Net.WebException
            ' Only web errors fall back; a manifest that is not JSON throws out of this method.
            streamFiles = fileNameMap
        End Try

        Dim topicsToDownload As New SortedDictionary(Of Integer, List(Of String))
        Dim availableTopics As New List(Of String)
        For Each topicName In streamFiles
            Dim fileName As String = topicName.Value
            ' Topics with neither a path nor a fallback name are skipped.
            If fileName.Length < 1 Then
                If fileNameMap.ContainsKey(topicName.Key) Then
                    fileName = fileNameMap(topicName.Key)
                Else
                    Continue For
                End If
            End If
            Dim topicUri As Uri = Nothing
            If Not Uri.TryCreate(sessionUrl & fileName, UriKind.Absolute, topicUri) Then
                logger.Warn("{983BCE28-5D8F-4770-9DA0-59923D736D4E}", "Found URI for data stream is not valid, skipping: " & sessionUrl & fileName)
                Continue For
            End If

            Dim fileContent As String()
            Try
                ' A failed download only drops that one topic.
                fileContent = client.DownloadString(topicUri).Split({System.Environment.NewLine}, StringSplitOptions.None)
            Catch ex As System.Net.WebException
                Continue For
            End Try


            If topicName.Key = "SessionInfo" Then
                ' The first line's first 12 characters are its time offset. The rest is the
                ' SessionInfo object, which sets SessionStartDateTime for every topic read after
                ' it.
                Dim rawSessionInfo As String = fileContent.First.Substring(12)
                Dim sessionInfo As JObject = JsonConvert.DeserializeObject(Of JObject)(FixJson(rawSessionInfo, False), New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None})
                Dim meeting As New JObject
                If sessionInfo.TryGetValue("Meeting", meeting) Then
                    StartSessionFromInfo(sessionInfo)
                End If
            End If

            If topicName.Key = "RaceControlMessages" Then
                ' When no line in the race control stream has the flag category, flags must come
                ' from TrackStatus instead.
                If Not fileContent.Any(Function(x As String) x.Contains("""Category"":""Flag""")) Then
                    UseRCMForStatus = False
                    defaultNames.Add("TrackStatus")
                End If
            End If
            For Each fileLine As String In fileContent
                ' Each line starts with a 12-character offset in the constant "c" format, such as
                ' "00:01:23.456". Shorter or unparseable lines are skipped.
                If Not fileLine.Length >= 12 Then
                    Continue For
                End If

                Dim timeString As String = fileLine.Substring(0, 12)
                Dim sessionTime As TimeSpan
                If Not TimeSpan.TryParseExact(timeString, "c", Nothing, sessionTime) Then
                    logger.Warn("{198FF637-D6F4-498D-9C39-017B89DDDE05}", "Session time found while parsing " & topicName.Key & " is invalid, skipping: " & fileLine)
                    Continue For
                End If

                ' With a start at 50400 seconds, "00:01:23.456" gives 50483.456, which rounds to
                ' the Integer key 50483. Lines from all topics that fall in the same rounded
                ' second stay together in topic-read order, and the sorted keys put the seconds in
                ' order.
                Dim sessionTimeDouble As Double = SessionStartTime + sessionTime.TotalSeconds
                Dim messageTime As String = SerializeDate(SessionStartDateTime.Add(sessionTime))
                Dim messageData As String = fileLine.Substring(12)
                ' messageTime is SessionStartDateTime plus the offset, so topics read before
                ' SessionInfo use whatever start was set earlier.
                Dim fullMessage As String = "[""" & topicName.Key & """, " & messageData & ", """ & messageTime & """]"
                If Not topicsToDownload.ContainsKey(sessionTimeDouble) Then
                    topicsToDownload.Add(sessionTimeDouble, New List(Of String))
                End If
                topicsToDownload(sessionTimeDouble).Add(fullMessage)
            Next
            availableTopics.Add(topicName.Key)
        Next

        ' Every default topic must be present, plus at least one of SessionStatus or SessionData
        ' for the start time.
        If availableTopics.Intersect(defaultNames).Count < defaultNames.Count Or Not (availableTopics.Contains("SessionStatus") OrElse availableTopics.Contains("SessionData")) Then
            'Complaint about all available topics should be processed w/ control
            System.Windows.Forms.MessageBox.Show($"Unfortunately, not all required data is available for the following session URL: {sessionUrl}.{System.Environment.NewLine}{System.Environment.NewLine}Please select a different session.")
            Return Nothing
        End If

        ' Concatenates the per-second groups in ascending key order.
        For Each topicList In topicsToDownload.Values
            returnList.AddRange(topicList)
        Next

        Return returnList
    End Function

    ''' <summary>
    ''' Derives the UTC session start from StartDate and GmtOffset; GmtOffset must be "hh:mm:ss"
    ''' with an optional leading minus. StartDate at 15:00:00 with GmtOffset "03:00:00" and a
    ''' non-qualifying type gives 3 + 1 = 4 hours, so a start of 11:00:00; for qualifying the start
    ''' is 12:00:00.
    ''' </summary>
    Private Sub StartSessionFromInfo(sessionInfo As JObject)
        Dim rawStartDate As String = sessionInfo("StartDate")
        Dim gmtOffset As String = sessionInfo("GmtOffset")
        Dim gmt As TimeSpan
        If gmtOffset.StartsWith("-") Then
            gmt = TimeSpan.ParseExact(gmtOffset.Substring(1), "hh\:mm\:ss", System.Globalization.CultureInfo.InvariantCulture)
            gmt = -gmt
        Else
            gmt = TimeSpan.ParseExact(gmtOffset, "hh\:mm\:ss", System.Globalization.CultureInfo.InvariantCulture)
        End If

        ' The comparison ignores case, and a missing Type counts as not qualifying.
        If Not sessionInfo.ContainsKey("Type") OrElse Not (CStr(sessionInfo("Type"))).ToLower = "qualifying" Then
            'Data appears to be an hour behind
            gmt += TimeSpan.FromHours(1)
        End If

        ' Start time includes a microsecond offset and a date offset
        SessionStartDateTime = DateTime.Parse(rawStartDate, System.Globalization.CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal) - gmt

    End Sub

    ''' <summary>
    ''' Writes one line per entry to fileName, replacing any existing file.
    ''' </summary>
    Private Sub CacheArchiveReplay(fileName As String, aRawLines As List(Of String))
        Dim fileStream As New FileStream(fileName, FileMode.Create, FileAccess.Write, FileShare.None)
        Dim writer As New StreamWriter(fileStream)
        For Each aRawLine As String In aRawLines
            writer.WriteLine(aRawLine)
        Next
        writer.Close()
        fileStream.Close()
    End Sub

    ''' <summary>
    ''' Returns the child only when it exists and is an object; callers treat Nothing as an absent
    ''' section and return early.
    ''' </summary>
    Private Function GetJObject(name As String, jobj As JObject) As JObject
        If jobj(name) IsNot Nothing AndAlso TypeOf jobj(name) Is JObject Then
            Return jobj(name)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the child only when it exists and is an array, with the same early-return use by
    ''' callers.
    ''' </summary>
    Private Function GetJArray(name As String, jobj As JObject) As JArray
        If jobj(name) IsNot Nothing AndAlso TypeOf jobj(name) Is JArray Then
            Return jobj(name)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Splits a line shaped ["topic", payload, "time"] into topic, payload text and time. It cuts
    ''' at the first comma, after the topic, and at the last comma, before the time, so commas
    ''' inside the payload are kept.
    ''' </summary>
    Private Function SplitBaseMessage(aMessage As String) As String()
        'Split a stream message to it's component parts
        Const findFirstComma As Integer = 1
        'The first comma should exist immeditely after the topic
        Dim parsedMessage As String() = aMessage.Split({","c}, 2)

        'Get topic
        Dim topic As String = parsedMessage(0).Replace("""", "").Substring(findFirstComma)

        ' Date does not contain a comma, so we can skip a character instead of splitting further
        Dim lastCommaLocation As Integer = parsedMessage(1).LastIndexOf(",")
        ' With no comma after the payload, the line cannot be split and Nothing is returned.
        If lastCommaLocation < 0 Then
            Return Nothing
        End If

        'Get data
        Dim messageData As String = parsedMessage(1).Substring(1, lastCommaLocation - 1)
        ' A payload ending in a quote is a quoted string. If it wrapped an object, only the
        ' closing quote is cut; otherwise every quote is removed, leaving, for instance, the
        ' base64 text of a ".z" topic.
        If messageData.Last = """" Then
            Dim finalChar As Integer = messageData.Length
            If messageData(finalChar - 2) = "}" Then
                messageData = FixJson(messageData.Substring(0, finalChar - 1), False)
            Else
                messageData = messageData.Replace("""", "")
            End If
        Else
            messageData = FixJson(messageData, False)
        End If


        'Get time
        Dim serverTime As String = parsedMessage(1).Substring(lastCommaLocation + 1).Replace("""", "").Replace("]", "").Replace(" ", "")
        ' A time written as a 10-character date, a space and the clock loses its space above. "T"
        ' is inserted at index 10 and "Z" appended to rebuild an ISO 8601 UTC timestamp.
        If Not serverTime.Contains("T") Then
            serverTime = serverTime.Insert(10, "T")
            serverTime += "Z"
        End If


        Return {topic, messageData, serverTime}
    End Function

    ''' <summary>
    ''' Writes milliseconds and a literal Z without converting the value, so callers pass UTC times.
    ''' </summary>
    Public Function SerializeDate(messageTime As DateTime) As String
        Return messageTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
    End Function

    ''' <summary>
    ''' "/a/b.json" gives CacheDir\a-b.txt: slashes become hyphens, the first character is dropped,
    ''' and everything from the first dot is cut.
    ''' </summary>
    Private Function GetCacheFileName(sessionStr As String) As String
        Directory.CreateDirectory(CacheDir)
        Return CacheDir + "\" + sessionStr.Replace("/", "-").Substring(1).Split({"."c}).First() + ".txt"
    End Function

    ''' <summary>
    ''' Returns Nothing; replays come in through ParseFile.
    ''' </summary>
    Public Function LoadReplay() As String
        Return Nothing
    End Function

End Class
