' Turns TranX passing records, received as socket bytes or replayed from stored hex text, into
' timing messages. ProcessSocketStream passes each socket's bytes through a per-socket buffer
' built with a CR LF delimiter. It logs the raw bytes as a RawTextMessage and sends '@' records to
' ProcessPassingMessage. That method maps transponder, passing time and driver to heartbeat,
' competitor, driver, sector, pit and line-crossing messages, using a JSON car and timeline
' configuration. A timer reloads that configuration about every five minutes, and a shared lock
' stops the swap while a message is being processed.
Imports GalveZa.Core.Definitions
Imports GalveZa.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Logging
Imports NLog

''' <summary>
''' Registered as a parser with four endpoints; each endpoint's socket id gets its own receive
''' buffer and its own timeline id.
''' </summary>
<TSMessageParser("{084213A2-6854-44B3-8ECC-A3DFCD6811D0}", "TranX (Lausitzring) Server", "1.0.0", NumberOfEndPoints:=4)>
Public Class TranXLausitzringMessageParser
    Implements IByteArraySocketTSMessageParser
    Implements ISetSessionStartTimeMessageParser
    Implements IDatabaseReplayTSMessageParser

    Private Shared logger As ExtendedLogger = CType(LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    ''' <summary>
    ''' Keyed by socket id and created on first data from that socket, so partial messages from
    ''' different sockets never mix.
    ''' </summary>
    Private myBuffers As New Dictionary(Of String, ByteArrayReceiverBuffer)
    ''' <summary>
    ''' Starts as an empty default and is replaced when the options name a config file and on each
    ''' timer reload.
    ''' </summary>
    Private myX2Config As New X2ConfigDefinition2

    Private Const SOR_ADDRESS As Integer = 0
    Private Const TOR_ADDRESS As Integer = 1
    Private Const START_ADDRESS_FIELDS As Integer = 3 'Sox Address is 2

    Private mySessionStartTime As DateTime
    Private myConfigFilePath As String = ""
    Private mySessionName As String = ""
    ''' <summary>
    ''' Cars that crossed a pit-in line; a pit-out message is only produced for cars in this set,
    ''' and the set ignores repeated pit-ins.
    ''' </summary>
    Private myListOfCarsInPits As New HashSet(Of String)

    Private myIsConnected As Boolean = False

    ''' <summary>
    ''' Held while a message is processed and while the reloaded config is swapped in, so one
    ''' message always sees a single config.
    ''' </summary>
    Private myLockObject As New Object


    Public Sub New(anOptions As CommunicationInterfaceOptions)
        ' One Try covers all keys, so a failing config file read also skips reading the session
        ' start time and session name.
        Try
            If anOptions IsNot Nothing Then
                If anOptions.AdditionalConnectionInformation.ContainsKey("TranX Config File Path") Then
                    myConfigFilePath = anOptions.AdditionalConnectionInformation("TranX Config File Path")
                    Dim configFileContents = IO.File.ReadAllText(myConfigFilePath)
                    myX2Config = Newtonsoft.Json.JsonConvert.DeserializeObject(Of X2ConfigDefinition2)(configFileContents)
                End If

                If anOptions.AdditionalConnectionInformation.ContainsKey("Session Start Time") Then
                    ' The result of TryParseExact is not checked; a value that doesn't match the
                    ' format leaves the start time at DateTime.MinValue.
                    DateTime.TryParseExact(anOptions.AdditionalConnectionInformation("Session Start Time"), "yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, mySessionStartTime)
                End If

                If anOptions.AdditionalConnectionInformation.ContainsKey("Session Name") Then
                    mySessionName = anOptions.AdditionalConnectionInformation("Session Name")
                End If
            End If
        Catch ex As Exception
            logger.Error(ex, "{0BE050C5-6B38-44C5-89AA-0FC029BCB77F}", "Error processing the CommunicationInterfaceOptions")
        End Try

        ' One-shot timer (period -1) that first fires after 5 minutes; HandleTimerTick re-arms it,
        ' so reloads never overlap.
        myTimer = New Threading.Timer(AddressOf HandleTimerTick, Nothing, 5 * 60 * 1000, -1)
    End Sub

    Private myTimer As Threading.Timer

    Private Sub HandleTimerTick(ByVal state As Object)
        ' Without a config file path there is nothing to reload, and the timer is not re-armed.
        If String.IsNullOrEmpty(myConfigFilePath) Then Exit Sub

        ' The file is read and parsed outside the lock, so a slow or failing read never blocks
        ' message processing; on failure the old config stays in use.
        Try
            Dim configFileContents = IO.File.ReadAllText(myConfigFilePath)
            Dim newConfig = Newtonsoft.Json.JsonConvert.DeserializeObject(Of X2ConfigDefinition2)(configFileContents)
            SyncLock myLockObject
                myX2Config = newConfig
            End SyncLock
        Catch ex As Exception
            logger.Error(ex, "{DCF39CB2-DAD7-42C5-8A13-1887EA710E71}", "Error reading config file")
        End Try

        myTimer.Change(5 * 60 * 1000, -1)
    End Sub

    Public ReadOnly Property Timeout As Integer Implements IByteArraySocketTSMessageParser.Timeout
        Get
            Return 60000 '1 minute =  60 seconds => 60'000 ms
        End Get
    End Property

    Public Event SendDataToServer As EventHandler(Of SendByteArrayDataToServerEventArgs) Implements IByteArraySocketTSMessageParser.SendDataToServer


    Public Sub HandleSocketConnectionMade(args As HandleSocketConnectionMadeArgs) Implements IByteArraySocketTSMessageParser.HandleSocketConnectionMade
        myIsConnected = True

    End Sub

    Public Sub HandleSocketConnectionEnded() Implements IByteArraySocketTSMessageParser.HandleSocketConnectionEnded
        myIsConnected = False
    End Sub

    Public Function ProcessSocketStream(streamData() As Byte, socketID As String) As BaseTimingMessage() Implements IByteArraySocketTSMessageParser.ProcessSocketStream
        Dim nowLocal = DateTime.Now


        Dim dataString As String = Text.Encoding.UTF8.GetString(streamData)

        Dim byteArray() As Byte = streamData

        ' The buffer is created with the two bytes CR LF, which act as the message delimiter for
        ' that socket.
        If Not myBuffers.ContainsKey(socketID) Then myBuffers.Add(socketID, New ByteArrayReceiverBuffer(New Byte() {&HD, &HA}))

        Dim messagesWithCorrectPrefix = myBuffers(socketID).ReceiveData(byteArray)

        Dim messagesAsList As New List(Of BaseTimingMessage)

        ' Stores the whole chunk as dash-separated hex plus ";" and the socket id, e.g. bytes 40
        ' 09 from "A" become "40-09;A"; ProcessDatabaseStream parses exactly this form back.
        messagesAsList.Add(New RawTextMessage(BitConverter.ToString(streamData) & ";" & socketID))

        ' Each message from the buffer is processed under the lock; messages that produce nothing
        ' add nothing to the result.
        For Each aMessage In messagesWithCorrectPrefix
            SyncLock myLockObject
                Dim rtv = ProcessByteArray(aMessage, socketID, nowLocal)
                If rtv IsNot Nothing Then
                    messagesAsList.AddRange(rtv)
                End If
            End SyncLock
        Next

        Return messagesAsList.ToArray
    End Function

    Private Function UnescapeByteArray(ByVal aByteArray() As Byte) As Byte()
        Dim formattedList As New List(Of Byte)
        For i = aByteArray.Count - 1 To 0 Step -1
            If aByteArray(i) = &H8D Then
                If formattedList.Count > 0 Then
                    formattedList(0) = formattedList(0) - &H20 'Replace NewLine with -
                End If
            Else
                formattedList.Insert(0, aByteArray(i))
            End If
        Next
        Return formattedList.ToArray
    End Function

    Private Function ProcessByteArray(bytes() As Byte, ByVal aSocketId As String, ByVal now As DateTime) As List(Of BaseTimingMessage)
        ' The second byte selects the record type, so each message needs at least two bytes; only
        ' '@' (passing) records produce messages.
        Dim eventType = bytes(1)

        Select Case eventType
            Case Asc("@") 'Passing @ 0 1 27618,611249999994    70,28,7,7,5 71,241,7,7,2 0 0 0 0 
                Return ProcessPassingMessage(bytes, aSocketId, now)
        End Select

        Return Nothing
    End Function

    Private Function GetAllTabIndexes(ByVal aMessage() As Byte) As List(Of Integer)

        Dim tabs As New List(Of Integer)

        For i = 0 To aMessage.Length - 1
            If aMessage(i) = Asc(vbTab) Then tabs.Add(i)
        Next
        GetAllTabIndexes = tabs
    End Function

    ''' <summary>
    ''' Fields are tab separated: transponder between tabs 2 and 3, passing time between tabs 3 and
    ''' 4, driver id between tabs 6 and 7. With tabs at 1, 3, 5, 9, 20, 22, 25 and 30, the
    ''' transponder is bytes 6 to 8 (start 5+1, length 9-5-1=3).
    ''' </summary>
    Private Function ProcessPassingMessage(aMessage() As Byte, ByVal aSocketId As String, ByVal now As Date) As List(Of BaseTimingMessage)
        Dim messageList As New List(Of BaseTimingMessage)

        Dim allTabs = GetAllTabIndexes(aMessage)
        ' Fewer than eight tabs means tab index 7 would not exist, so the record is dropped.
        If allTabs.Count < 8 Then Return Nothing

        Dim transponder As String = ""
        Dim carNum As String = ""
        Dim driverId As String = ""


        Dim transponderStart = allTabs(2) + 1
        Dim carNumStart = allTabs(3) + 1
        Dim driverIdStart = allTabs(6) + 1

        Dim transponderLength = allTabs(3) - allTabs(2) - 1
        Dim carNumLength = allTabs(4) - allTabs(3) - 1
        Dim driverIdLength = allTabs(7) - allTabs(6) - 1

        transponder = Text.Encoding.UTF8.GetString(aMessage.Skip(transponderStart).Take(transponderLength).ToArray)
        Dim passed = Text.Encoding.UTF8.GetString(aMessage.Skip(carNumStart).Take(carNumLength).ToArray)
        driverId = Text.Encoding.UTF8.GetString(aMessage.Skip(driverIdStart).Take(driverIdLength).ToArray)

        Dim stamp = Helpers.StringFunctions.ParseStringAsDouble(passed)
        ' A passing time that can't be parsed drops the whole record, including the competitor and
        ' driver messages.
        If Double.IsNaN(stamp) Then Return Nothing

        ' Every passing from a socket is on one timeline, e.g. socket "A" gives "A-1"; the
        ' config's timeline ids must use this form.
        Dim trackID = aSocketId & "-" & "1"

        ' The first manual car whose transponder list holds this transponder wins; without a match
        ' the transponder itself becomes the car id and the category stays "Unknown".
        Dim carXDef = myX2Config.ManualCarDefinitions.FirstOrDefault(Function(x) x.TransponderIDs.Contains(transponder))
        Dim carID = ""
        Dim carCategory = "Unknown"
        Dim carMake = ""
        Dim teamName = ""

        If carXDef Is Nothing Then
            carID = transponder
        Else
            carID = carXDef.HHCarID
            carCategory = carXDef.CarCategory
            carMake = carXDef.CarMake
            teamName = carXDef.TeamName
            If carXDef.DriverDefinitions IsNot Nothing Then
                ' Driver ids with no matching driver definition are passed on unchanged as the
                ' driver name.
                Dim drivDef = carXDef.DriverDefinitions.FirstOrDefault(Function(x) x.DriverID = driverId)
                If drivDef IsNot Nothing Then
                    driverId = drivDef.DriverName
                End If
            End If
        End If


        Dim heartbeat = GetTimeOfDayAndSessionTimeFromStamp(stamp)
        messageList.Add(New HeartbeatMessage(Definitions.Enums.eTrackStatus.Green, -1, -1, heartbeat.Item2, heartbeat.Item1))


        ' Unknown cars announce no class, but their competitor message still carries the category
        ' "Unknown".
        If Not carCategory = "Unknown" Then
            messageList.Add(New ClassInformationMessage(carCategory, carCategory))
        End If

        messageList.Add(New CompetitorMessage(carID, carID, 1, 0, carCategory, teamName, carMake))
        messageList.Add(New DriverMessage("", driverId, carID, True))

        ' The car id is empty when the transponder field is empty or the matched definition has no
        ' car id; then no crossing or pit messages follow.
        If Not String.IsNullOrEmpty(carID) Then
            Dim SectorId = trackID
            Dim oldTimelineId = trackID
            ' A crossing of the first in-pit start/finish line is counted on the first main
            ' start/finish line. The main list needs at least one entry.
            If myX2Config.InPitStartFinishLines.Any AndAlso SectorId = myX2Config.InPitStartFinishLines(0) Then SectorId = myX2Config.StartFinishLines(0)

            ' A crossing is only reported when a sector ends on this timeline; it is flagged as
            ' start/finish when the timeline is in StartFinishLines.
            Dim sectorDefiniton = myX2Config.Sectors.FirstOrDefault(Function(x) x.EndTimeLine = SectorId)
            If sectorDefiniton IsNot Nothing Then
                Dim sectorTime As New AdvSectorTimeLineCrossing(carID, SectorId, heartbeat.Item1, -1, myX2Config.StartFinishLines.Contains(SectorId), heartbeat.Item2, False)
                messageList.Add(sectorTime)
            Else
                logger.InfoExt("{5603B3BA-7511-4A20-8EB1-8BF5286D5A5B}", "Sector is nothing: " & SectorId)
            End If


            ' Pit checks use the timeline id before the in-pit remapping, so a line can be both an
            ' in-pit start/finish and a pit line.
            If myX2Config.PitInTimeLines.Contains(oldTimelineId) Then
                myListOfCarsInPits.Add(carID)

                Dim pitIn As New PitInMessage(carID, heartbeat.Item2, heartbeat.Item1)
                messageList.Add(pitIn)
            ElseIf myX2Config.PitOutTimeLines.Contains(oldTimelineId) Then
                If myListOfCarsInPits.Contains(carID) Then
                    myListOfCarsInPits.Remove(carID)

                    Dim pitOut As New PitOutMessage(carID, heartbeat.Item2, -1, heartbeat.Item1)
                    messageList.Add(pitOut)
                End If
            End If

            ' Needs at least one main start/finish line; the fourth argument is true when the
            ' crossing came from the first in-pit line.
            If SectorId = myX2Config.StartFinishLines(0) Then

                Dim basicTimeCrossing As New BasicTimeCrossingMessage(carID, Double.MaxValue, heartbeat.Item2, myX2Config.InPitStartFinishLines.Any AndAlso oldTimelineId = myX2Config.InPitStartFinishLines(0), False)
                messageList.Add(basicTimeCrossing)
            End If
        End If
        Return messageList
    End Function

    ''' <summary>
    ''' Item1 is the time of day in seconds, Item2 the seconds since the session start. If the stamp
    ''' gives 10:01:30 and the session started at 10:00:00, Item1 is 36090 and Item2 is 90.
    ''' </summary>
    Private Function GetTimeOfDayAndSessionTimeFromStamp(ByVal aStamp As Double) As Tuple(Of Double, Double)
        ' The stamp is seconds since 1970-01-01, so 60 gives 00:01:00 and a time of day of 60 s.
        Dim TODTime = DateTimeExtensions.GetDateTimeFromUnixTimestampMillisecond(1970, aStamp)
        Dim SessionTime = (TODTime - mySessionStartTime).TotalSeconds
        Dim TOD = TODTime.TimeOfDay.TotalSeconds

        Return New Tuple(Of Double, Double)(TOD, SessionTime)
    End Function

    ''' <summary>
    ''' Builds only a heartbeat from field 1 and returns an empty list when that field is absent.
    ''' </summary>
    Private Function ProcessTimeMessage(fields As Dictionary(Of Byte, Object)) As List(Of BaseTimingMessage)
        Dim messageList As New List(Of BaseTimingMessage)
        If Not fields.ContainsKey(1) Then Return messageList

        Dim stamp = CULng(fields(1))

        Dim tuple = GetTimeOfDayAndSessionTimeFromStamp(stamp)

        messageList.Add(New HeartbeatMessage(Definitions.Enums.eTrackStatus.Green, -1, -1, tuple.Item2, tuple.Item1))

        Return messageList
    End Function


    Private Function ProcessStatusMessage(aFields As Dictionary(Of Byte, Object)) As List(Of BaseTimingMessage)
        Dim messageList As List(Of BaseTimingMessage)
        Return messageList
    End Function

    ''' <summary>
    ''' Sends a not-started heartbeat and the track built from the current config; a session info
    ''' message is added only when a session name was given.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IByteArraySocketTSMessageParser.GetInitializationMessages

        Dim rtv As New List(Of BaseTimingMessage) From {
            New HeartbeatMessage(Enums.eTrackStatus.NotStarted, -1, -1, -1, -1),
            X2Helpers.GetTrackMessage(myX2Config)
            }

        If Not String.IsNullOrEmpty(mySessionName) Then
            rtv.Add(New SessionInfoMessage(mySessionName, mySessionName, Enums.eSessionType.Race, Me, DateTime.Now))
        End If

        Return rtv.ToArray
    End Function

    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements BrivoVik.Core.Definitions.Communication.IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        ' Expects exactly one ";" as written by ProcessSocketStream; a socket id containing ";"
        ' makes the line unusable.
        Dim splits = streamData.Split(";", StringSplitOptions.None)
        If splits.Count <> 2 Then Return Nothing

        Dim serverBytesString = splits(0)
        ' An empty chunk is stored as an empty hex part and is skipped here.
        If String.IsNullOrEmpty(serverBytesString) Then Return Nothing

        Dim byteStrings() = serverBytesString.Split("-", StringSplitOptions.None)
        Dim byteArray(byteStrings.Length - 1) As Byte
        For i = 0 To byteStrings.Length - 1
            ' Each dash-separated part is parsed as base-16, so "40-09" gives bytes 40 and 09,
            ' which then go through the normal socket path and its buffers.
            byteArray(i) = Convert.ToByte(byteStrings(i), 16)
        Next
        Return Me.ProcessSocketStream(byteArray, splits(1)) 'Convert to Byte Array and Return Stream
    End Function

    ''' <summary>
    ''' Returns the index of the first line, sector or speed-trap crossing, e.g. 2 for heartbeat,
    ''' competitor, sector crossing; it returns the list count when there is none.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(aRawMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        Dim index = 0
        Try
            While index < aRawMessageList.Count AndAlso Not (TypeOf aRawMessageList(index) Is BasicTimeCrossingMessage Or TypeOf aRawMessageList(index) Is AdvSectorTimeLineCrossing Or TypeOf aRawMessageList(index) Is SpeedTrapCrossingMessage)
                index += 1
            End While
        Catch ex As Exception

        End Try
        Return index
    End Function

    Public Function GetSessionStartTime() As Date Implements ISetSessionStartTimeMessageParser.GetSessionStartTime
        Return mySessionStartTime
    End Function

    ''' <summary>
    ''' Only session times computed after this call use the new start; messages already produced
    ''' keep their values.
    ''' </summary>
    Public Sub UpdateSessionStartTime(aNewTime As Date) Implements ISetSessionStartTimeMessageParser.UpdateSessionStartTime
        mySessionStartTime = aNewTime
    End Sub

    ''' <summary>
    ''' Format for showing the start time, which has milliseconds, unlike the format parsed from the
    ''' options.
    ''' </summary>
    Public Function GetDateTimeFormatForUser() As String Implements ISetSessionStartTimeMessageParser.GetDateTimeFormatForUser
        Return "yyyy-MM-dd HH:mm:ss.fff"
    End Function

End Class
