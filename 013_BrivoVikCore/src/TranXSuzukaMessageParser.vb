' Turns a CR LF framed byte stream from a timing server into timing messages, and replays stored
' raw records through the same path. ProcessSocketStream buffers each socket's bytes, emits a raw
' hex record, then dispatches each complete frame by its second byte, and only type 0x40 passing
' frames produce messages. Passings are split on tabs, their millisecond timestamps are converted
' against the session start time, and transponders are looked up in a JSON config. A timer reloads
' that config every five minutes and swaps it under myLockObject, the same lock that frame
' processing holds.
Imports System.Text
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BeldeVel.Core.NETStandard.Logging


<TSMessageParser("{109AA935-0603-4478-A9CE-AA508D8D8B5E}", "TranX (Suzuka) Server", "1.0.0", NumberOfEndPoints:=7)>
Public Class TranXSuzukaMessageParser
    Implements IByteArraySocketTSMessageParser, IDatabaseReplayTSMessageParser, ISetSessionStartTimeMessageParser

    ''' <summary>
    ''' One receive buffer per socket ID, each splitting on CR LF (13, 10), so a frame split across
    ''' several reads is rebuilt before parsing.
    ''' </summary>
    Private myBuffers As Dictionary(Of String, ByteArrayReceiverBuffer) = New Dictionary(Of String, ByteArrayReceiverBuffer)

    ''' <summary>
    ''' Starts as an empty instance and is later replaced whole, never mutated, by the constructor
    ''' or the timer reload.
    ''' </summary>
    Private myX2Config As X2ConfigDefinition2 = New X2ConfigDefinition2
    ''' <summary>
    ''' Session seconds are measured from this value; it stays at DateTime's default if the option
    ''' is missing or fails to parse.
    ''' </summary>
    Private mySessionStartTime As DateTime
    Private myConfigFilePath As String = ""
    Private mySessionName As String = ""
    Private myIsConnected As Boolean = False

    Private myLockObject As New Object

    ''' <summary>
    ''' One-shot timer that HandleTimerTick re-arms after each run, so reloads never overlap.
    ''' </summary>
    Private myTimer As Threading.Timer

    Private Const SOR_ADDRESS As Integer = 0
    Private Const TOR_ADDRESS As Integer = 1
    Private Const START_ADDRESS_FIELDS As Integer = 3

    Private Shared logger As ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    ''' <summary>
    ''' All options are read inside one Try, so a missing or invalid config file also skips the
    ''' session time and name keys. The timer starts in every case.
    ''' </summary>
    Public Sub New(anOptions As CommunicationInterfaceOptions)
        Try
            If anOptions IsNot Nothing Then
                If anOptions.AdditionalConnectionInformation.ContainsKey("TranX Config File Path") Then
                    myConfigFilePath = anOptions.AdditionalConnectionInformation("TranX Config File Path")
                    Dim lFileContents As String = IO.File.ReadAllText(myConfigFilePath)

                    myX2Config = Newtonsoft.Json.JsonConvert.DeserializeObject(Of X2ConfigDefinition2)(lFileContents)
                End If

                If anOptions.AdditionalConnectionInformation.ContainsKey("Session Start Time") Then
                    ' The option must match this exact format with invariant culture, otherwise
                    ' TryParseExact leaves the start time at DateTime.MinValue.
                    DateTime.TryParseExact(anOptions.AdditionalConnectionInformation("Session Start Time"), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, mySessionStartTime)
                End If

                If anOptions.AdditionalConnectionInformation.ContainsKey("Session Name") Then
                    mySessionName = anOptions.AdditionalConnectionInformation("Session Name")
                End If

            End If
        Catch ex As Exception
            logger.Error(ex, "{0BE050C5-6B38-44C5-89AA-0FC029BCB77F}", "Error processing the CommunicationInterfaceOptions")
        End Try
        ' Due in 300000 ms (five minutes) with an infinite period, so it fires only once until
        ' re-armed.
        myTimer = New Threading.Timer(AddressOf HandleTimerTick, Nothing, 300000, Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Reads and deserializes outside the lock and only swaps the reference inside it, so frame
    ''' processing waits just for the assignment. A failed read keeps the old config. With no path
    ''' the timer is never re-armed.
    ''' </summary>
    Private Sub HandleTimerTick(aState As Object)
        If Not String.IsNullOrEmpty(myConfigFilePath) Then
            Try
                Dim lFileContents = IO.File.ReadAllText(myConfigFilePath)
                Dim lNewDef = Newtonsoft.Json.JsonConvert.DeserializeObject(Of X2ConfigDefinition2)(lFileContents)
                SyncLock myLockObject
                    myX2Config = lNewDef
                End SyncLock
            Catch ex As Exception
                logger.Error(ex, "{DCF39CB2-DAD7-42C5-8A13-1887EA710E71}", "Error reading config file")
            End Try
            ' Re-armed even after an error, so a bad file is retried on the next tick.
            myTimer.Change(300000, Threading.Timeout.Infinite)
        End If
    End Sub

    Public ReadOnly Property Timeout As Integer Implements IByteArraySocketTSMessageParser.Timeout
        Get
            Return 60000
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
        Dim lNow = DateTime.Now
        Dim lStrData = Encoding.UTF8.GetString(streamData)
        Dim lData() As Byte = streamData
        If Not myBuffers.ContainsKey(socketID) Then
            myBuffers.Add(socketID, New ByteArrayReceiverBuffer(New Byte() {13, 10}))
        End If
        ' Returns only the frames completed so far; partial data stays in the socket's buffer for
        ' the next read.
        Dim lMessages = myBuffers(socketID).ReceiveData(lData)


        Dim lMessageList As New List(Of BaseTimingMessage)

        ' Written for every read, even one with no complete frame, as dash-separated hex bytes,
        ' then ";" and the socket ID. This is exactly the form ProcessDatabaseStream parses back.
        lMessageList.Add(New RawTextMessage(BitConverter.ToString(streamData) & ";" & socketID))

        For Each lMessage In lMessages
            ' Taken per frame so a config swap cannot happen partway through one passing.
            SyncLock myLockObject
                Dim lTimingMessages = ProcessByteArray(lMessage, socketID, lNow)
                If lTimingMessages IsNot Nothing Then
                    lMessageList.AddRange(lTimingMessages)
                End If
            End SyncLock
        Next

        Return lMessageList.ToArray
    End Function

    Private Function UnescapeByteArray(aByteArray() As Byte) As Byte()
        Dim lCharArray As New List(Of Byte)

        For lCounter = aByteArray.Count - 1 To 0 Step -1
            If aByteArray(lCounter) = &H8D Then
                If lCharArray.Count > 0 Then
                    lCharArray(0) -= &H20
                End If
            Else
                lCharArray.Insert(0, aByteArray(lCounter))
            End If
        Next

        Return lCharArray.ToArray
    End Function

    ''' <summary>
    ''' Reads the second byte, so a frame must be at least two bytes long. Nothing returned is
    ''' skipped by ProcessSocketStream.
    ''' </summary>
    Private Function ProcessByteArray(bytes() As Byte, aSocketId As String, now As DateTime) As List(Of BaseTimingMessage)
        Dim lMessageType As Byte = bytes(1)

        Select Case lMessageType
            Case &H40
                Return ProcessPassingMessage(bytes, aSocketId, now)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Positions of every tab byte (0x09), in ascending order, so list index n is the nth tab.
    ''' </summary>
    Private Function GetAllTabIndexes(aMessage() As Byte) As List(Of Integer)
        Dim lToReturn = New List(Of Integer)
        For lCounter = 0 To aMessage.Length - 1
            If aMessage(lCounter) = &H9 Then
                lToReturn.Add(lCounter)
            End If
        Next

        Return lToReturn

    End Function

    ''' <summary>
    ''' Fields are the bytes between consecutive tabs: after tab 2 is the transponder ID, after tab
    ''' 3 a millisecond Unix timestamp, after tab 6 a driver ID. At least eight tabs are required.
    ''' Example: tabs at 5, 9, 12, 20 put the transponder at bytes 13 to 19 (length 20 - 12 - 1 =
    ''' 7).
    ''' </summary>
    Private Function ProcessPassingMessage(aMessage() As Byte, aSocketId As String, now As Date) As List(Of BaseTimingMessage)
        Dim lToReturn As New List(Of BaseTimingMessage)

        Dim lTabs = GetAllTabIndexes(aMessage)
        If lTabs.Count < 8 Then Return Nothing


        Dim lTimeStart = lTabs(2) + 1
        Dim lIDStart = lTabs(3) + 1
        Dim lLapCountStart = lTabs(6) + 1


        Dim lTimeLength = lTabs(3) - lTabs(2) - 1
        Dim lIDLength = lTabs(4) - lTabs(3) - 1
        Dim lLapCountLength = lTabs(7) - lTabs(6) - 1

        ' lStampStr receives the transponder field and lTimeStr the timestamp field, as the
        ' following lines use them.
        Dim lStampStr = Encoding.UTF8.GetString(aMessage.Skip(lTimeStart).Take(lTimeLength).ToArray)
        Dim lTimeStr = Encoding.UTF8.GetString(aMessage.Skip(lIDStart).Take(lIDLength).ToArray)
        Dim lLapCountStr = Encoding.UTF8.GetString(aMessage.Skip(lLapCountStart).Take(lLapCountLength).ToArray)

        Dim lStamp = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(lTimeStr)
        ' An unparsable timestamp drops the whole frame, heartbeat included.
        If Double.IsNaN(lStamp) Then Return Nothing
        ' Every passing on a socket gets the same timeline key, e.g. socket "S1" gives "S1-1", so
        ' config timeline lists must use this form.
        Dim lNewHash As String = aSocketId & "-" & "1"

        Dim lTransponderID As String = lStampStr

        Dim lTimeData = GetTimeOfDayAndSessionTimeFromStamp(lStamp)

        lToReturn.Add(New HeartbeatMessage(BrivoVik.Core.Definitions.Enums.eTrackStatus.GreenFlagAllCarsOnTrack, -1, -1, lTimeData.Item2, lTimeData.Item1))

        ' First car whose transponder list holds the ID. For an unknown transponder the car number
        ' is the transponder ID, the class is "Unknown" and the driver name is the raw driver
        ' field.
        Dim lCarDef = myX2Config.ManualCarDefinitions.FirstOrDefault(Function(x) x.TransponderIDs.Contains(lTransponderID))
        Dim lCarNumber As String = ""
        Dim lClass As String = "Unknown"
        Dim lMake As String = ""
        Dim lTeamName As String = ""
        Dim lDriverName As String = lLapCountStr

        If lCarDef IsNot Nothing Then
            lCarNumber = lCarDef.HHCarID
            lClass = lCarDef.CarCategory
            lMake = lCarDef.CarMake
            lTeamName = lCarDef.TeamName

            If lCarDef.DriverDefinitions IsNot Nothing Then
                ' The driver name falls back to the raw driver field when the car has no matching
                ' driver ID.
                Dim lDriverDef = lCarDef.DriverDefinitions.FirstOrDefault(Function(x) x.DriverID = lLapCountStr)
                If lDriverDef IsNot Nothing Then
                    lDriverName = lDriverDef.DriverName
                End If
            End If
        Else
            lCarNumber = lTransponderID
        End If

        ' A class message is sent only for a configured class, never for the "Unknown"
        ' placeholder.
        If lClass <> "Unknown" Then lToReturn.Add(New ClassInformationMessage(lClass, lClass))
        lToReturn.Add(New CompetitorMessage(lCarNumber, lCarNumber, 1, 0, lClass, lTeamName, lMake))


        lToReturn.Add(New DriverMessage("", lDriverName, lCarNumber, True))


        ' Empty only when the transponder field or the configured HHCarID is empty. Then no
        ' crossing or pit messages are produced.
        If Not String.IsNullOrEmpty(lCarNumber) Then
            Dim lSectorToUse = lNewHash

            ' A pit-lane start/finish crossing is treated as the main start/finish line. The
            ' main list needs at least one entry, or indexing (0) throws.
            If myX2Config.InPitStartFinishLines.Any AndAlso lSectorToUse = myX2Config.InPitStartFinishLines(0) Then
                lSectorToUse = myX2Config.StartFinishLines(0)
            End If

            ' A key with no sector ending on it is only logged. Pit and start/finish handling
            ' below still run.
            Dim lSector = myX2Config.Sectors.FirstOrDefault(Function(x) x.EndTimeLine = lSectorToUse)

            If lSector IsNot Nothing Then
                ' Marked as a start/finish crossing when the (possibly remapped) key is in
                ' StartFinishLines.
                Dim lSTCM = New AdvSectorTimeLineCrossing(lCarNumber, lSectorToUse, lTimeData.Item1, -1, myX2Config.StartFinishLines.Contains(lSectorToUse), lTimeData.Item2, False)
                lToReturn.Add(lSTCM)
            Else
                logger.InfoExt("{5603B3BA-7511-4A20-8EB1-8BF5286D5A5B}", "Sector is nothing: " & lSectorToUse)

            End If

            ' Pit-in takes precedence, so a key listed in both lists yields only a PitInMessage.
            If myX2Config.PitInTimeLines.Contains(lNewHash) Then
                Dim lPIM = New PitInMessage(lCarNumber, lTimeData.Item2, lTimeData.Item1)
                lToReturn.Add(lPIM)
            ElseIf myX2Config.PitOutTimeLines.Contains(lNewHash) Then
                Dim lPOM = New PitOutMessage(lCarNumber, lTimeData.Item2, -1, lTimeData.Item1)
                lToReturn.Add(lPOM)
            End If

            ' Compares with the first start/finish line, so StartFinishLines must hold an entry.
            ' The pit-lane flag tests the raw key, so a remapped pit crossing is still reported as
            ' pit lane.
            If lSectorToUse = myX2Config.StartFinishLines(0) Then
                Dim lBTCM = New BasicTimeCrossingMessage(lCarNumber, Double.MaxValue, lTimeData.Item2, myX2Config.InPitStartFinishLines.Any AndAlso lNewHash = myX2Config.InPitStartFinishLines(0), False)
                lToReturn.Add(lBTCM)
            End If
        End If

        Return lToReturn
    End Function

    ''' <summary>
    ''' Item1 is time of day in seconds and Item2 is seconds since the session start. Example: a
    ''' stamp at 14:30:00, 90 s after the start, gives (52200, 90).
    ''' </summary>
    Private Function GetTimeOfDayAndSessionTimeFromStamp(aStamp As Double) As Tuple(Of Double, Double)
        Dim lTime = DateTimeExtensions.GetDateTimeFromUnixTimestampMillisecond(1970, aStamp)

        Dim lSessionSeconds = (lTime - mySessionStartTime).TotalSeconds

        Dim lTodSeconds = lTime.TimeOfDay.TotalSeconds

        Return New Tuple(Of Double, Double)(lTodSeconds, lSessionSeconds)
    End Function


    Private Function ProcessTimeMessage(fields As Dictionary(Of Byte, Object)) As List(Of BaseTimingMessage)
        Dim lToReturn As New List(Of BaseTimingMessage)
        If Not fields.ContainsKey(1) Then Return lToReturn

        Dim lTimeStamp = CULng(fields(1))
        Dim lTimeData = GetTimeOfDayAndSessionTimeFromStamp(lTimeStamp)

        lToReturn.Add(New HeartbeatMessage(Enums.eTrackStatus.GreenFlagAllCarsOnTrack, -1, -1, lTimeData.Item2, lTimeData.Item1))

        Return lToReturn
    End Function

    Private Function ProcessStatusMessage(aFields As Dictionary(Of Byte, Object)) As List(Of BaseTimingMessage)
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends a NotSet heartbeat with all times -1, the track from the current config, and a Race
    ''' session info only when a session name was configured.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IByteArraySocketTSMessageParser.GetInitializationMessages
        Dim lToReturn As New List(Of BaseTimingMessage)

        lToReturn.Add(New HeartbeatMessage(Enums.eTrackStatus.NotSet, -1, -1, -1, -1))
        lToReturn.Add(X2Helpers.GetTrackMessage(myX2Config))

        If Not String.IsNullOrEmpty(mySessionName) Then
            lToReturn.Add(New SessionInfoMessage(mySessionName, mySessionName, Enums.eSessionType.Race, Me, Date.Now))
        End If

        Return lToReturn.ToArray
    End Function

    ''' <summary>
    ''' Expects "hex-bytes;socketID" with exactly one ";", e.g. "0D-0A;S1" becomes bytes {13, 10}
    ''' from socket S1. Any other count or an empty byte part returns Nothing. A non-hex pair makes
    ''' Convert.ToByte throw.
    ''' </summary>
    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        Dim lSplit = streamData.Split(";")
        If lSplit.Count <> 2 Then Return Nothing

        Dim lByteStr As String = lSplit(0)
        If String.IsNullOrEmpty(lByteStr) Then Return Nothing

        Dim lByteArraySplit = lByteStr.Split("-")
        Dim lByteArray(lByteArraySplit.Length - 1) As Byte

        For lCounter = 0 To lByteArraySplit.Length - 1
            lByteArray(lCounter) = Convert.ToByte(lByteArraySplit(lCounter), 16)
        Next

        Return ProcessSocketStream(lByteArray, lSplit(1))
    End Function

    ''' <summary>
    ''' Returns the index of the first basic, sector or speed trap crossing, or the list count if
    ''' there is none. An exception is swallowed and the count reached so far is returned.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(aRawMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        Dim lCounter = 0
        Try
            While lCounter < aRawMessageList.Count AndAlso (TypeOf aRawMessageList(lCounter) IsNot BasicTimeCrossingMessage And TypeOf aRawMessageList(lCounter) IsNot AdvSectorTimeLineCrossing And TypeOf aRawMessageList(lCounter) IsNot SpeedTrapCrossingMessage)
                lCounter += 1
            End While
        Catch ex As Exception

        End Try

        Return lCounter
    End Function

    ''' <summary>
    ''' DateTime.MinValue when no start time was parsed or set.
    ''' </summary>
    Public Function GetSessionStartTime() As Date Implements ISetSessionStartTimeMessageParser.GetSessionStartTime
        Return mySessionStartTime
    End Function

    ''' <summary>
    ''' Affects only passings processed after the call; messages already produced keep their session
    ''' times.
    ''' </summary>
    Public Sub UpdateSessionStartTime(aNewTime As Date) Implements ISetSessionStartTimeMessageParser.UpdateSessionStartTime
        mySessionStartTime = aNewTime
    End Sub

    ''' <summary>
    ''' Includes milliseconds, unlike the constructor's "Session Start Time" option format.
    ''' </summary>
    Public Function GetDateTimeFormatForUser() As String Implements ISetSessionStartTimeMessageParser.GetDateTimeFormatForUser
        Return "yyyy-MM-dd HH:mm:ss.fff"
    End Function
End Class
