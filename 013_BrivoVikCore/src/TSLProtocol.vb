' Converts a line-based timing feed into the application's timing messages, for live sockets,
' database replay and text-file replay alike; each line carries a message type and a JSON payload.
' ProcessStream buffers partial input, cuts complete lines at carriage returns and passes each one
' to ProcessIndividualString, which dispatches on the type name to one handler per kind of
' message. The handlers share per-session state: competitor, driver, CAN and sector ID maps, the
' session start used to turn Unix timestamps into session time, time-remaining figures, and the
' pit and finish lists. Login, subscription and throttled refresh requests go back to the server
' through the SendDataToServer event. Sector definitions are collected until complete, then
' emitted as one track message ahead of the next non-sector message.
Option Explicit On

Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports BeldeVel.Core.NETStandard.Extensions
Imports BeldeVel.Core.NETStandard.Helpers
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.DBSupportTypes
Imports BrivoVik.Core.Definitions.Enums
Imports BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages
Imports GalveZa.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Newtonsoft.Json.Linq
Imports NLog

<TSMessageParserAttribute("{4E6CFD0D-3D99-42E0-BAC3-D067F5280D51}", "TSL Timing", "1.0.0", ErrorRetryAttempts:=5)>
Public Class TSLProtocol
    Implements Definitions.Communication.ISocketTSMessageParser, Definitions.Communication.ITextReplayTSMessageParser, Definitions.Communication.IDatabaseReplayTSMessageParser

#Region "Private Classes"
    ''' <summary>
    ''' One sector or speed-trap definition from a Sector message. Value equality over all four
    ''' properties lets HandleSectorMessage ignore an exact repeat. An entry with the same ID but
    ''' changed values is still replaced.
    ''' </summary>
    Private Class SectorDefinition
        Public Property SectorID As String
        Public Property SectorName As String
        Public Property StartDistance As Double
        Public Property SectorLength As Double

        Public Overrides Function Equals(obj As Object) As Boolean
            If TypeOf obj IsNot SectorDefinition Then Return False

            Dim otherSectorDef = DirectCast(obj, SectorDefinition)

            Return otherSectorDef.SectorID = SectorID AndAlso
                otherSectorDef.SectorName = SectorName AndAlso
                otherSectorDef.StartDistance = StartDistance AndAlso
                otherSectorDef.SectorLength = SectorLength
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Concatenates the same four values that Equals compares, so two definitions that are
            ' equal always give the same string and therefore the same hash.
            Return (SectorID + SectorName + StartDistance.ToString + SectorLength.ToString).GetHashCode
        End Function
    End Class
#End Region

#Region "Constructor and Private Vars"
    Private Shared logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger))
    Private Shared PROTOCOL_ID As Guid = Guid.Parse("{4E6CFD0D-3D99-42E0-BAC3-D067F5280D51}")

    ''' <summary>
    ''' Long.MaxValue written as text is treated as an absent numeric value. ParseTimeInSeconds and
    ''' ParseDecimalField compare the raw token text against it before parsing.
    ''' </summary>
    Private Shared ReadOnly NO_DATA_VALUE As String = Long.MaxValue.ToString
    ''' <summary>
    ''' GPS timestamps are seconds counted from this UTC origin; adding them to it gives the
    ''' DateTime that CarGpsPointMessage takes.
    ''' </summary>
    Private Shared ReadOnly UNIX_EPOCH As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

    Public ReadOnly Property Timeout As Integer Implements ISocketTSMessageParser.Timeout
        Get
            Return 15000
        End Get
    End Property

    Public Event ErrorReceivedFromTSServer As ErrorReceivedFromTSServerHandler Implements ISocketTSMessageParser.ErrorReceivedFromTSServer

    Public Event SendDataToServer(sender As Object, e As SendDataToServerEventArgs) Implements ISocketTSMessageParser.SendDataToServer

    ''' <summary>
    ''' Session start in Unix seconds, taken from ActualStart. It stays -1 until known, and while it
    ''' is negative every handler that converts to session time returns nothing or a placeholder.
    ''' </summary>
    Private myCurrentSessionStartTime As Double = -1
    Private myCurrentSessionId As Integer = -1
    ''' <summary>
    ''' Set when a Sector message adds or replaces a definition, and cleared once the track message
    ''' is built or the definitions are reset. Together with myIsTrackDefinitionCompleted it decides
    ''' when ProcessIndividualString emits a track message.
    ''' </summary>
    Private myIsInTrackDefinitionMode As Boolean = False
    Private myIsTrackDefinedForSession As Boolean = False

    ''' <summary>
    ''' Track length from ActiveSession, compared against the summed sector lengths before the track
    ''' message is released.
    ''' </summary>
    Private myTrackLenght As Integer
    ''' <summary>
    ''' Scheduled session length in whole seconds, or -1 when ActiveSession gave none; used as the
    ''' fallback for time-to-go.
    ''' </summary>
    Private myLengthTime As Long = -1
    Private myTotalOfSectorsLengths As Integer
    ''' <summary>
    ''' Last SessionTimeRemaining from a Ping and the Unix time it was reported at. GetTimeToGo
    ''' counts down from this pair in preference to the scheduled length.
    ''' </summary>
    Private myLastKnownTimeRemaining As Double = -1.0
    Private myLastKnownTimeRemainingTimeOfDay As Double = -1.0

    ''' <summary>
    ''' ID of the sector with the greatest start distance, which BuildTrackMessage treats as the
    ''' start/finish line. Inter crossings on it are flagged as finish-line crossings.
    ''' </summary>
    Private mySFTimeLineName As String = ""

    Private myApiKey As String = ""
    Private mySharedSecret As String = ""
    Private mySubscribeToGps As Boolean = True
    Private myGpsMaxRateHz As Double = 5.0
    ''' <summary>
    ''' Unix time of the last accepted GPS point for each CAN ID, used to drop points that arrive
    ''' faster than myGpsMaxRateHz.
    ''' </summary>
    Private myLastGpsTimeByCanID As New Dictionary(Of String, Double)

    Private myConnectionOptions As CommunicationInterfaceOptions = Nothing
    ''' <summary>
    ''' Sector and speed-trap definitions collected from Sector messages, together with the
    ''' SessionID they belong to. Definitions from a different session replace the stored ones
    ''' rather than being mixed in.
    ''' </summary>
    Private mySectorDefinitions As New List(Of SectorDefinition)
    Private mySpeedTrapDefinitions As New List(Of SectorDefinition)
    Private mySectorDefinitionsSessionId As Integer = -1

    ''' <summary>
    ''' Maps server sector IDs to the names S1..Sn and speed-trap IDs to Spd1..Spdn. Every
    ''' BuildTrackMessage call rebuilds them, and Inter messages use them to name the loops they
    ''' report.
    ''' </summary>
    Private mySectorIDNameCorrelation As New Dictionary(Of String, String)
    Private mySpeedTrapIDNameCorrelation As New Dictionary(Of String, String)
    ''' <summary>
    ''' Competitor ID to start number, CAN ID to start number, and driver ID to display name, all
    ''' filled from ActiveCompetitor. A miss in any of these makes the handlers request a fresh
    ''' competitor list and drop the message.
    ''' </summary>
    Private myCarIDNumberCorrelation As New Dictionary(Of String, String)
    Private myCanIDCarNumberCorrelation As New Dictionary(Of String, String)
    Private myDriverIDNameCorrelation As New Dictionary(Of String, String)
    ''' <summary>
    ''' Start number to the driver ID last announced as in the car, so that GetDriverInCarMessage
    ''' emits a DriverMessage only when this changes.
    ''' </summary>
    Private myCarCurrentDriverID As New Dictionary(Of String, String)
    Private myEventName As String = ""
    Private myUTCOffset As Double = 0
    ''' <summary>
    ''' Start numbers of cars between PitIn and PitOut. Driver line-ups received for these cars are
    ''' parked in delayedBaseTimingMessages until the car leaves the pit, or crosses the line in the
    ''' pit lane.
    ''' </summary>
    Private listCarsInPits As New List(Of String)
    Private delayedBaseTimingMessages As New Dictionary(Of String, List(Of DriverMessage))
    Private myCategoryAlias As New CategoryAlias

    ''' <summary>
    ''' Minimum gap in seconds between repeated GET requests, so a burst of messages for unknown
    ''' cars or sectors sends one request rather than one per message.
    ''' </summary>
    Const ACTIVE_COMPETITOR_REQUEST_THROTTLE_SECONDS As Integer = 30
    Const SECTOR_DEFINITIONS_REQUEST_THROTTLE_SECONDS As Integer = 30

    ''' <summary>
    ''' DateTime(0) lies far in the past, so the first request of each kind is always sent.
    ''' </summary>
    Private LastActiveCompetitorRequestTime As DateTime = New DateTime(0)
    Private LastSectorDefinitionsRequestTime As DateTime = New DateTime(0)

    ''' <summary>
    ''' Supplies extra sectors and speed traps for the track message and turns named loop crossings
    ''' into further messages. It is reset on every new session ID.
    ''' </summary>
    Protected myFeedManager As BaseDoubleFeedManager = New BaseDoubleFeedManager()
    Private mySFAtPitIn As Boolean = False
    ''' <summary>
    ''' For each car, the session times of lap crossings already handled, so a repeated Lap message
    ''' for the same passing produces nothing.
    ''' </summary>
    Private myCarCrossingsLookUp As New Dictionary(Of String, HashSet(Of Double))
    Private myIsRaceFinished As Boolean
    ''' <summary>
    ''' Unix time of the newest accepted Flag message. Flags with an older or equal timestamp are
    ''' ignored, so a repeated or late flag cannot move the track state backwards.
    ''' </summary>
    Private myLastFlagTimeOfDay As Double = -1
    ''' <summary>
    ''' Latest time of day used for heartbeats. It only ever increases, so out-of-order messages
    ''' never move the reported session clock back.
    ''' </summary>
    Private myLastHeartbeatTimeOfDay As Double = -1
    ''' <summary>
    ''' Cars that have taken the chequered flag. Once the race is finished, each car's next lap is
    ''' accepted and the car is added here; after that its laps and intermediates are dropped.
    ''' </summary>
    Private myListOfCarsThatCrossedTheChequeredFlag As New List(Of String)

    ''' <summary>
    ''' The most recent ActiveEvent line with its SI and CR framing restored. It is prepended to the
    ''' raw text of a new session portion, so that portion starts with the event details.
    ''' </summary>
    Private myLastActiveEventRawMessage As String = ""

    ''' <summary>
    ''' Reads settings from AdditionalConnectionInformation by exact key name and ignores unknown
    ''' keys. Booleans accept "true" in any case. A GPS rate that is NaN, infinite or negative
    ''' leaves the default of 5 Hz. The feed manager is only initialised when options are supplied.
    ''' </summary>
    Public Sub New(ByVal aConnectionOptions As CommunicationInterfaceOptions)
        myMessageString = ""
        myMinimumNumberOfSectors = 0

        If aConnectionOptions IsNot Nothing Then
            myConnectionOptions = aConnectionOptions

            For Each kvPair In myConnectionOptions.AdditionalConnectionInformation
                Select Case kvPair.Key
                    Case "API Key"
                        myApiKey = kvPair.Value
                    Case "Shared Secret"
                        mySharedSecret = kvPair.Value
                    Case "SF At Pit In"
                        mySFAtPitIn = kvPair.Value.ToLower = "true"
                    Case "Subscribe GPS"
                        mySubscribeToGps = kvPair.Value.ToLower = "true"
                    Case "GPS Max Rate (Hz)"
                        Dim parsed = BeldeVel.Core.NETStandard.Helpers.StringFunctions.ParseStringAsDouble(kvPair.Value)
                        ' A rate of 0 is accepted and switches GPS throttling off, since
                        ' HandleGpsMessage only throttles when the rate is positive.
                        If Not Double.IsNaN(parsed) AndAlso Not Double.IsInfinity(parsed) AndAlso parsed >= 0 Then
                            myGpsMaxRateHz = parsed
                        End If
                End Select
            Next

            myFeedManager.Initialize(aConnectionOptions, 1)
        End If
    End Sub

#End Region

#Region "Socket Handling and Base Message Parsing"
    Public Sub HandleSocketConnectionMade(args As HandleSocketConnectionMadeArgs) Implements Definitions.Communication.ISocketTSMessageParser.HandleSocketConnectionMade
        'Nothing to do here yet..
        '**** See AuthChallengeMessage 
    End Sub

    Private Sub RequestActiveCompetitorsMessage()
        ' Sends at most one request per throttle window. The timestamp is updated only when a
        ' request actually goes out, so a suppressed call does not extend the window.
        If (Date.Now - LastActiveCompetitorRequestTime).TotalSeconds > ACTIVE_COMPETITOR_REQUEST_THROTTLE_SECONDS Then
            RaiseEvent SendDataToServer(Me, New SendDataToServerEventArgs(New String() {ControlCharacters.SI & "GET ActiveCompetitor" & vbCr}))
            LastActiveCompetitorRequestTime = Date.Now
        End If
    End Sub

    ''' <summary>
    ''' Same throttling as the competitor request, but with its own timestamp so the two kinds of
    ''' request never suppress each other.
    ''' </summary>
    Private Sub RequestSectorDefinitionsMessage()
        If (Date.Now - LastSectorDefinitionsRequestTime).TotalSeconds > SECTOR_DEFINITIONS_REQUEST_THROTTLE_SECONDS Then
            RaiseEvent SendDataToServer(Me, New SendDataToServerEventArgs(New String() {ControlCharacters.SI & "GET Sector" & vbCr}))
            LastSectorDefinitionsRequestTime = Date.Now
        End If
    End Sub

    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IMessageParser.GetInitializationMessages
        Return Nothing
    End Function

    ''' <summary>
    ''' Text after the last carriage return of the previous call, kept until the rest of that line
    ''' arrives.
    ''' </summary>
    Private myMessageString As String = ""
    ''' <summary>
    ''' Highest number parsed from a sector name such as "Sector 3". The sector list counts as
    ''' complete once it holds at least this many entries.
    ''' </summary>
    Private myMinimumNumberOfSectors As Integer = 0

    ''' <summary>
    ''' Prepends the leftover partial line, then walks the buffer one carriage-return-terminated
    ''' line at a time, strips leading SI characters and hands each line to ProcessIndividualString.
    ''' A RawTextMessage comes first in the result and is later cut to exactly the complete lines
    ''' consumed. Whatever follows the last carriage return is kept in myMessageString, so a line
    ''' split across two reads is parsed once, whole.
    ''' </summary>
    Public Function ProcessStream(ByVal streamData As String, ByVal socketID As String) As BaseTimingMessage() Implements ISocketTSMessageParser.ProcessSocketStream, IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        Dim returnValue As New List(Of BaseTimingMessage)
        Dim rawMessage As New RawTextMessage(streamData)
        returnValue.Add(rawMessage)
        Dim StreamData2 As String = myMessageString & streamData
        Dim lastSessionRawMessageStartPosition As Integer
        Dim lastSessionRawPrefix As String = ""

        Dim currentPosition As Integer = 0
        Do
            ' Consecutive carriage returns are skipped one at a time, so empty lines never reach
            ' the parser.
            If currentPosition < StreamData2.Length AndAlso StreamData2(currentPosition) = ControlChars.Cr Then
                currentPosition += 1
                Continue Do
            End If
            Dim carriageReturnPosition As Integer = StreamData2.IndexOf(ControlChars.Cr, currentPosition)

            ' No terminator is left, so the remaining text is an incomplete line and stays
            ' buffered for the next call.
            If carriageReturnPosition = -1 Then Exit Do

            ' Captured before parsing, so that a session change caused by this very line can be
            ' detected afterwards.
            Dim currentSessionID = myCurrentSessionId
            Dim newMessages() As BaseTimingMessage = ProcessIndividualString(StreamData2.Substring(currentPosition, carriageReturnPosition - currentPosition).TrimStart(CChar(ControlCharacters.SI)), socketID)
            If newMessages IsNot Nothing Then
                returnValue.AddRange(newMessages)
            End If

            ' When the line switched from one real session to another, the raw text before this
            ' line is closed off as the old session's portion. A fresh RawTextMessage then starts
            ' at this line, prefixed with the last ActiveEvent line, and is appended after the
            ' messages this line produced. Example: buffer "A\rB\r" where B carries a new ID gives
            ' "A\r" and a portion starting at B. Moving from -1 to a first session does not split.
            If myCurrentSessionId <> currentSessionID AndAlso currentSessionID <> -1 Then
                'This message causes the creation of a new session portion 
                'Pass the position and then reset it
                TruncateRawMessage(returnValue, rawMessage, lastSessionRawPrefix, StreamData2, lastSessionRawMessageStartPosition, currentPosition)
                lastSessionRawPrefix = myLastActiveEventRawMessage
                lastSessionRawMessageStartPosition = currentPosition

                rawMessage = New RawTextMessage(String.Empty)
                returnValue.Add(rawMessage)
            End If

            ' Moves past the terminator, so currentPosition always marks the end of the last
            ' complete line handled.
            currentPosition = carriageReturnPosition + 1
        Loop

        ' Closes the last raw portion at the end of the consumed text. If no complete line was
        ' consumed since that portion began, the raw message is removed from the result instead of
        ' being sent empty.
        TruncateRawMessage(returnValue, rawMessage, lastSessionRawPrefix, StreamData2, lastSessionRawMessageStartPosition, currentPosition)

        myMessageString = StreamData2.Substring(currentPosition)

        Return returnValue.ToArray
    End Function

    ''' <summary>
    ''' Sets a raw message to the given prefix plus the buffer slice from aRawStart to aRawEnd, or
    ''' removes it from the list when the slice is empty. The slice includes carriage returns but
    ''' never a trailing partial line, so the raw text matches what was parsed.
    ''' </summary>
    Private Sub TruncateRawMessage(aRetList As List(Of BaseTimingMessage), aRawMessage As RawTextMessage, aRawPrefix As String, aBuffer As String, aRawStart As Integer, aRawEnd As Integer)
        If aRawEnd <= aRawStart Then
            aRetList.Remove(aRawMessage)
        Else
            aRawMessage.MessageString = aRawPrefix & aBuffer.Substring(aRawStart, aRawEnd - aRawStart)
        End If
    End Sub

    ''' <summary>
    ''' Expects "DATA &lt;Type&gt; &lt;json&gt;". The type name is read from five characters past
    ''' the start of "DATA" up to the next space, and the rest is parsed as a JSON object; for
    ''' example, "DATA Lap {...}" gives type "Lap". Lines without "DATA" return Nothing, and JSON
    ''' that fails to parse returns an empty array. Any other exception is logged, and the messages
    ''' gathered so far are returned.
    ''' </summary>
    Public Function ProcessIndividualString(aString As String, socketID As String) As BaseTimingMessage()
        Dim returnValue As New List(Of BaseTimingMessage)
        Dim rawMessage As New RawTextMessage(aString)

        Try
            Dim dataLocation As String = aString.IndexOf("DATA")
            If dataLocation = -1 Then Return Nothing

            ' Skips "DATA" and the single separator after it.
            Dim jsonStartIndex As Integer = CInt(dataLocation + 5)
            Dim rawMessageType As String = ""

            Do Until aString(jsonStartIndex) = " "
                rawMessageType &= aString(jsonStartIndex)
                jsonStartIndex += 1
            Loop
            Dim jsonPayload As String = aString.Substring(jsonStartIndex)
            Dim jObj As JObject

            Try
                jObj = JObject.Parse(jsonPayload)
            Catch ex As Exception
                logger.Error(ex, "{B33F4D61-9706-422B-8F3B-1A3B3B0671C9}", "Error parsing JSON string: " & jsonPayload)
                ' A broken competitor payload leaves the maps incomplete, so a fresh competitor
                ' list is requested.
                If rawMessageType.Contains("ActiveCompetitor") Then
                    RequestActiveCompetitorsMessage()
                End If
                Return returnValue.ToArray
            End Try

            Dim msgs() As BaseTimingMessage = Nothing

            ' Sector messages arrive as a series, so the track is only emitted once some other
            ' message follows. Two further conditions apply: the sector count has reached the
            ' highest sector number seen, and the summed sector lengths are at most 1 short of the
            ' track length (or exceed it). Example: track 4000 with sectors summing to 3999
            ' passes, while 3998 does not.
            If rawMessageType <> "Sector" Then
                If myIsInTrackDefinitionMode AndAlso myIsTrackDefinitionCompleted AndAlso myTrackLenght <= myTotalOfSectorsLengths + 1 Then
                    Dim trackMessage As AdvTrackInformationMessage = BuildTrackMessage()
                    If trackMessage IsNot Nothing Then returnValue.Add(trackMessage)
                    ' Cleared even when building failed, so a failure is not retried until another
                    ' Sector message turns definition mode back on.
                    myIsInTrackDefinitionMode = False
                End If
            End If

            Select Case rawMessageType
                Case "ActiveEvent"
                    HandleActiveEventMessage(jObj)
                    ' Stored with its SI and CR framing, so it can be prepended verbatim to a new
                    ' session's raw text.
                    myLastActiveEventRawMessage = ControlCharacters.SI & aString & vbCr

                Case "ActiveSession"
                    ' Handlers that need a receipt time get the creation time of the
                    ' RawTextMessage built for this line, not a time from the payload.
                    msgs = HandleActiveSessionMessage(jObj, rawMessage.MessageTime)

                Case "Sector"
                    HandleSectorMessage(jObj)

                Case "ActiveCompetitor"
                    msgs = HandleActiveCompetitorMessage(jObj, rawMessage.MessageTime)

                Case "Inter"
                    msgs = HandleInterMessage(jObj, rawMessage.MessageTime)

                Case "Lap"
                    msgs = HandleLapMessage(jObj, rawMessage.MessageTime)

                Case "Ping"
                    msgs = HandlePingMessage(jObj)

                Case "PitIn"
                    msgs = HandlePitInMessage(jObj, rawMessage.MessageTime)

                Case "PitOut"
                    msgs = HandlePitOutMessage(jObj, rawMessage.MessageTime)

                Case "RCMsg"
                    msgs = HandleRaceControlMessage(jObj)

                Case "Result"
                    msgs = HandleResultMessage(jObj)

                Case "Flag"
                    msgs = HandleFlagMessage(jObj)

                Case "Weather"
                    msgs = HandleWeatherMessage(jObj)

                Case "GPS"
                    msgs = HandleGpsMessage(jObj)

                Case "Infringement"
                    msgs = HandleInfringementMessage(jObj)

                Case "AuthChallenge"
                    HandleAuthChallengeMessage(jObj)

                Case "AuthResult"
                    HandleAuthResultMessage(jObj, socketID)

            End Select

            If msgs IsNot Nothing Then
                returnValue.AddRange(msgs)
            End If

        Catch ex As Exception
            logger.Error(ex, "{6CDC2790-8E31-4D5A-B1CF-ED3ECB17ACED}", "Error processing message from TSL " & aString)
        End Try

        Return returnValue.ToArray
    End Function

    ''' <summary>
    ''' Answers the server's challenge with HMAC-SHA256 of the Base64-decoded challenge, keyed with
    ''' the Base64-decoded shared secret. The result is sent back Base64-encoded together with the
    ''' API key. Nothing is sent when the challenge, key or secret is empty. Text that is not valid
    ''' Base64 throws, and ProcessIndividualString logs the exception.
    ''' </summary>
    Private Sub HandleAuthChallengeMessage(ajObj As JObject)
        If MessageHasRequiredFields(ajObj, {"ChallengeString"}) Then

            Dim challengeString As String = ajObj("ChallengeString")

            'Generate the challenge response and send it back over

            If Not String.IsNullOrEmpty(challengeString) AndAlso Not String.IsNullOrEmpty(myApiKey) AndAlso Not String.IsNullOrEmpty(mySharedSecret) Then
                Dim challengeBytes() As Byte = Convert.FromBase64String(challengeString)
                Dim sharedSecretBytes() As Byte = Convert.FromBase64String(mySharedSecret)

                Dim generatedHash As Byte()

                Using hmac As New HMACSHA256(sharedSecretBytes)
                    generatedHash = hmac.ComputeHash(challengeBytes)
                End Using

                Dim responseString As String = Convert.ToBase64String(generatedHash)
                ' Framed like every outgoing command: SI first, CR last.
                Dim responseMessage As String = ControlCharacters.SI & $"DATA ChallengeResponse {{ ""ApiKey"": ""{myApiKey}"", ""ResponseString"": ""{responseString}"" }}" & vbCr

                RaiseEvent SendDataToServer(Me, New SendDataToServerEventArgs(New String() {responseMessage}))
            End If

        End If
    End Sub

    ''' <summary>
    ''' A Success value of "0" raises ErrorReceivedFromTSServer for this socket. Any other value
    ''' counts as success and sends the subscription and option commands in one event. GPS is
    ''' subscribed only when the "Subscribe GPS" option is on.
    ''' </summary>
    Private Sub HandleAuthResultMessage(ajObj As JObject, socketID As String)
        If MessageHasRequiredFields(ajObj, {"Success"}) Then
            Dim authResult = CStr(ajObj("Success"))

            If authResult = "0" Then
                'Not authorised
                Dim errorMessage As New ErrorReceivedFromTSServerEventArgs("Authorization Denied", socketID)
                RaiseEvent ErrorReceivedFromTSServer(Me, errorMessage)
            Else

                'Subscribe to messages
                Dim subscriptionFlags As New List(Of String) From {
                    """RCMsg"": 1",
                    """Sector"": 1",
                    """Flag"": 1",
                    """Weather"": 1",
                    """Infringement"": 1"
                }
                If mySubscribeToGps Then subscriptionFlags.Add("""GPS"": 1")

                Dim messages() As String = {ControlCharacters.SI & "SET Subscribe { " & String.Join(", ", subscriptionFlags) & " }" & vbCr,
                                            ControlCharacters.SI & "SET Options {""SendPartialUpdates"" : 0, ""SendUtilityVehicles"" : 1}" & vbCr}
                RaiseEvent SendDataToServer(Me, New SendDataToServerEventArgs(messages))

                ' Starts the competitor-request throttle window at login, so handlers that meet
                ' unknown cars in the first 30 seconds do not send GET ActiveCompetitor.
                LastActiveCompetitorRequestTime = Date.Now

            End If

        End If
    End Sub

#End Region

#Region "Event Message Handling"

    ''' <summary>
    ''' Passes free text through as a race-control message with Double.MaxValue as its time, the
    ''' no-time marker used throughout this parser. Empty text yields nothing.
    ''' </summary>
    Private Function HandleRaceControlMessage(ajObj As JObject) As BaseTimingMessage()
        If Not MessageHasRequiredFields(ajObj, {"Message"}) Then Return Nothing

        Dim raceControlMessage As String = ajObj("Message")

        If Not String.IsNullOrEmpty(raceControlMessage) Then
            Return {New GeneralRaceControlMessage(raceControlMessage, Double.MaxValue)}

        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds text such as "#12 - FCY SPEEDING - 87.3 km/h - LAP 14" from the start number and
    ''' type-specific details; unknown types are shown upper-cased. Speed arrives in metres per
    ''' second, so 24.25 becomes 87.3. The message is timed in session seconds when both Timestamp
    ''' and the session start are known, and with Double.MaxValue otherwise.
    ''' </summary>
    Private Function HandleInfringementMessage(ajObj As JObject) As BaseTimingMessage()
        If Not MessageHasRequiredFields(ajObj, {"CompetitorID", "Type"}) Then Return Nothing

        Dim compKey As String = CStr(ajObj("CompetitorID"))
        If Not myCarIDNumberCorrelation.ContainsKey(compKey) Then
            'Force an update of the active competitor details
            RequestActiveCompetitorsMessage()
            Return Nothing
        End If
        Dim carNumber As String = myCarIDNumberCorrelation(compKey)

        Dim infringementType As String = CStr(ajObj("Type"))

        Dim messageString As String
        Select Case infringementType

            Case "FCYSpeeding"
                messageString = $"#{carNumber} - FCY SPEEDING"

                ' A missing or negative speed parses to -1 and leaves the text without a speed.
                Dim speedKph As Double = ParseSpeedInKph(ajObj("Speed"))
                If speedKph >= 0 Then
                    messageString &= $" - {speedKph.ToString("F1", CultureInfo.InvariantCulture)} km/h"
                End If

            Case "Touring"
                messageString = $"#{carNumber} - TOURING"
                Dim percentOfBest = ParseDecimalField(ajObj("PercentageOfBest"))
                If percentOfBest IsNot Nothing Then
                    messageString &= $" - {percentOfBest.Value.ToString("F1", CultureInfo.InvariantCulture)}% OF BEST"
                End If

            Case Else
                messageString = $"#{carNumber} - {infringementType.ToUpper}"
        End Select

        Dim lapNumber As String = GetStringField(ajObj, "Lap")
        ' The lap is appended exactly as sent, as text.
        If Not String.IsNullOrEmpty(lapNumber) Then messageString &= $" - LAP {lapNumber}"

        Dim timeOfIncident = ParseTimeInSeconds(ajObj("Timestamp"))

        If timeOfIncident = Double.MaxValue OrElse myCurrentSessionStartTime < 0 Then
            Return {New GeneralRaceControlMessage(messageString, Double.MaxValue)}
        End If

        Return {New GeneralRaceControlMessage(messageString, timeOfIncident - myCurrentSessionStartTime, timeOfIncident)}
    End Function

    ''' <summary>
    ''' Produces a results update with the lap count, the best lap number and the best lap time in
    ''' seconds (Double.MaxValue when absent). Laps and FastLapNumber must be integer text;
    ''' otherwise Integer.Parse throws and ProcessIndividualString logs it.
    ''' </summary>
    Private Function HandleResultMessage(ajObj As JObject) As BaseTimingMessage()

        If Not MessageHasRequiredFields(ajObj, {"CompetitorID", "Laps", "FastLapNumber", "FastLapTime"}) Then Return Nothing

        Dim compKey As String = CStr(ajObj("CompetitorID"))
        If Not myCarIDNumberCorrelation.ContainsKey(compKey) Then
            'Force an update of the active competitor details
            RequestActiveCompetitorsMessage()
            Return Nothing
        End If
        Dim carNumber As String = myCarIDNumberCorrelation(compKey)

        Dim bestLapTime As Double = ParseTimeInSeconds(ajObj("FastLapTime"))

        Dim laps = Integer.Parse(CStr(ajObj("Laps")))
        Dim bestLap = Integer.Parse(CStr(ajObj("FastLapNumber")))
        Dim result = New LaptimeResultsUpdateMessage(carNumber, laps, Double.MaxValue, bestLapTime, bestLap, Double.MaxValue)

        Return {result}
    End Function

#End Region

#Region "ActiveEvent and ActiveSession Messages"

    ''' <summary>
    ''' Stores the event name and UTC offset for later ActiveSession and GPS messages, without
    ''' emitting anything itself. For example, an offset of 3600000000 is kept as 1.0 hour.
    ''' </summary>
    Private Sub HandleActiveEventMessage(ajObj As JObject)
        If MessageHasRequiredFields(ajObj, {"EventName"}) Then
            myEventName = CStr(ajObj("EventName"))
        End If

        If MessageHasRequiredFields(ajObj, {"UTCOffset"}) Then
            'This is the offset in microseconds from UTC 
            myUTCOffset = Double.Parse(CStr(ajObj("UTCOffset")))
            'Convert to hours
            myUTCOffset = myUTCOffset / 1000000.0 / 3600.0
        End If
    End Sub

    ''' <summary>
    ''' Every ActiveSession re-emits an EventMessage, a SessionInfoMessage and a HeartbeatMessage. A
    ''' new session ID first clears all per-session state and requests sector definitions, while the
    ''' same ID only refreshes values. All times in the payload are in microseconds.
    ''' </summary>
    Private Function HandleActiveSessionMessage(ajObj As JObject, aTimeOfReceipt As DateTime) As BaseTimingMessage()
        If Not MessageHasRequiredFields(ajObj, {"ID", "Name"}) Then Return Nothing

        Dim returnValue As New List(Of BaseTimingMessage)

        Dim sessionID As Integer = CInt(ajObj("ID"))
        Dim sessionName As String = CStr(ajObj("Name"))
        If MessageHasRequiredFields(ajObj, {"TrackLength"}) Then
            myTrackLenght = CInt(ajObj("TrackLength"))
        End If

        If MessageHasRequiredFields(ajObj, {"LengthTime"}) Then
            ' Converts microseconds to whole seconds; for example, 5400000000 becomes 5400.
            myLengthTime = CLng(ajObj("LengthTime"))
            myLengthTime = CLng(myLengthTime / 1000000)
        End If

        ' The event name is cleared along with everything else, so the display name for the new
        ' session falls back to series and track until the next ActiveEvent arrives.
        If sessionID <> myCurrentSessionId Then
            myCurrentSessionId = sessionID
            myCurrentSessionStartTime = -1
            myIsTrackDefinedForSession = False
            myCarCurrentDriverID.Clear()
            myLastGpsTimeByCanID.Clear()
            myCarCrossingsLookUp.Clear()
            myEventName = ""
            myListOfCarsThatCrossedTheChequeredFlag.Clear()
            listCarsInPits.Clear()
            delayedBaseTimingMessages.Clear()
            myIsRaceFinished = False
            myLastFlagTimeOfDay = -1
            myLastHeartbeatTimeOfDay = -1
            myLastKnownTimeRemaining = -1.0
            myLastKnownTimeRemainingTimeOfDay = -1.0

            ' The request is throttled; if one went out in the last 30 seconds, the new session
            ' relies on Sector messages already on their way or on a later request triggered by an
            ' Inter message.
            RequestSectorDefinitionsMessage()

            'Make sure the feed manager is reset too as we seem to be having issues with the GPS messages 
            'from the previous session being passed through
            myFeedManager.Reset()
        End If

        'Always recreate event and sessions info messages
        Dim sessionType = eSessionType.Other
        ' Any non-null Type other than "race" (in any case) counts as practice, and an absent Type
        ' stays Other.
        Dim sessionTypeString As String = CStr(ajObj("Type"))
        If sessionTypeString IsNot Nothing Then
            Select Case sessionTypeString.ToLower
                Case "race"
                    sessionType = eSessionType.Race
                Case Else
                    sessionType = eSessionType.Practice
            End Select
        End If

        'There are two options here - ActualStart and StartingTime
        'StartingTime is for when the session is about to go green 
        'ActualStart is for whne the session has gone green

        Dim sessionActualStartTime As String = CStr(ajObj("ActualStart"))
        ' ActualStart is rounded to whole microseconds and converted to seconds. Until it appears,
        ' the session start stays -1 and the timing handlers drop position messages.
        If sessionActualStartTime IsNot Nothing Then
            Dim sastnumber As Double = StringFunctions.ParseStringAsDouble(sessionActualStartTime)

            If Not Double.IsNaN(sastnumber) Then
                Dim sastLngValue As Long = CType(sastnumber, Long)
                myCurrentSessionStartTime = CDbl(sastLngValue) / 1000000
            End If
        End If

        Dim trackStatus As eTrackStatus = eTrackStatus.Unspecified

        Dim sessionState As String = CStr(ajObj("State"))
        If sessionState IsNot Nothing Then
            Select Case sessionState
                Case "Green"
                    trackStatus = eTrackStatus.Green
                Case "Yellow"
                    trackStatus = eTrackStatus.Yellow
                Case "FCY"
                    trackStatus = eTrackStatus.FCY
                Case "Red"
                    trackStatus = eTrackStatus.Red
                Case "Finished"
                    trackStatus = eTrackStatus.Finish
                Case Else
                    trackStatus = eTrackStatus.Unspecified
            End Select

            ' Only recognised states change the finished flag. Finished sets it, any other known
            ' state clears it, and an unknown state leaves it as it was.
            If trackStatus <> eTrackStatus.Unspecified Then
                myIsRaceFinished = trackStatus = eTrackStatus.Finish
            End If
        End If

        ' Series falls back to the session name. Series "GT" with event "Spring Cup" shows "GT -
        ' Spring Cup"; with no event but track "North" it shows "GT - North"; with neither, the
        ' name stays the empty event name.
        Dim sSeries As String = sessionName
        Dim tSeries As String = CStr(ajObj("Series"))
        If tSeries IsNot Nothing Then sSeries = tSeries

        Dim track As String = ""
        Dim tTrack As String = CStr(ajObj("TrackDisplayName"))
        If tTrack IsNot Nothing Then track = tTrack

        Dim displayEventName As String = myEventName
        If myEventName <> "" Then
            displayEventName = sSeries & " - " & myEventName
        ElseIf track <> "" Then
            displayEventName = sSeries & " - " & track
        End If

        returnValue.Add(New EventMessage(displayEventName, aTimeOfReceipt))

        ' Passes a lap count of -1 and the scheduled length in seconds. The Unix time-of-day mode
        ' matches the Unix-second times used in all messages from this parser.
        Dim sessionInfo As New SessionInfoMessage(CStr(sessionID), sessionName, sessionType, Me, aTimeOfReceipt, New Integer?(-1), New Double?(myLengthTime), Nothing)
        sessionInfo.UTCOffset = myUTCOffset

        sessionInfo.SessionTimeOfDayMode = eSessionTimeOfDayMode.Unix

        If myCurrentSessionStartTime >= 0 Then
            sessionInfo.SessionStartTime = myCurrentSessionStartTime
        End If
        returnValue.Add(sessionInfo)

        'Now the race has finished - avoid further heartbeats (which would restart FF mode)
        Dim timeToGo As Double = -1
        ' Time-to-go is TimeRemaining in seconds, otherwise the scheduled length (which may itself
        ' be -1), and -1 once the race is finished. Laps are sent as Integer.MaxValue.
        If Not myIsRaceFinished Then
            timeToGo = ParseTimeInSeconds(ajObj("TimeRemaining"))
            If timeToGo = Double.MaxValue Then
                timeToGo = myLengthTime
            End If
        End If

        Dim heartbeat As New HeartbeatMessage(trackStatus, Integer.MaxValue, timeToGo, Double.MaxValue, Double.MaxValue)
        returnValue.Add(heartbeat)

        Return returnValue.ToArray()
    End Function

#End Region

#Region "Flag, Weather and GPS Messages"

    ''' <summary>
    ''' Turns a flag change into a heartbeat carrying the new track status. The following are
    ''' dropped: unknown flag types, a Green after the finish, a missing timestamp, and a timestamp
    ''' not newer than the last accepted flag. An accepted flag sets the finished state to whether
    ''' it is Finish, so a Red after the finish clears it.
    ''' </summary>
    Private Function HandleFlagMessage(ajObj As JObject) As BaseTimingMessage()
        If Not MessageHasRequiredFields(ajObj, {"FlagType", "Timestamp"}) Then Return Nothing

        Dim flagType As eTrackStatus = GetTrackStatusFromFlagType(CStr(ajObj("FlagType")))

        If flagType = eTrackStatus.Unspecified Then Return Nothing

        If myIsRaceFinished AndAlso flagType = eTrackStatus.Green Then Return Nothing

        Dim timeOfDayUnix As Double = ParseTimeInSeconds(ajObj("Timestamp"))

        If timeOfDayUnix = Double.MaxValue OrElse timeOfDayUnix <= myLastFlagTimeOfDay Then Return Nothing

        myLastFlagTimeOfDay = timeOfDayUnix

        Dim hbMessage = CreateHeartbeat(flagType, timeOfDayUnix)

        myIsRaceFinished = flagType = eTrackStatus.Finish

        Return {hbMessage}
    End Function

    ''' <summary>
    ''' The "Down" variants map to Green in the same way as "Green" itself; unknown names give
    ''' Unspecified, which HandleFlagMessage discards.
    ''' </summary>
    Private Function GetTrackStatusFromFlagType(aFlagType As String) As eTrackStatus
        Select Case aFlagType
            Case "Green", "YellowDown", "FCYDown", "RedDown"
                Return eTrackStatus.Green
            Case "Yellow"
                Return eTrackStatus.Yellow
            Case "FCY"
                Return eTrackStatus.FCY
            Case "Red"
                Return eTrackStatus.Red
            Case "Finish"
                Return eTrackStatus.Finish
        End Select

        Return eTrackStatus.Unspecified
    End Function

    ''' <summary>
    ''' Records the server's SessionTimeRemaining together with the server time. Once the session
    ''' start is known, it emits a no-change heartbeat, which keeps the session clock moving between
    ''' other messages.
    ''' </summary>
    Private Function HandlePingMessage(ajObj As JObject) As BaseTimingMessage()
        Dim timeOfDayUnix As Double = ParseTimeInSeconds(ajObj("ServerTime"))
        If timeOfDayUnix = Double.MaxValue Then Return Nothing

        Dim timeRemainingInSession As Double = ParseTimeInSeconds(ajObj("SessionTimeRemaining"))
        If timeRemainingInSession <> Double.MaxValue Then
            'Yes this message has a red in it 
            'Maintain our list of the last time to go reported by the server
            myLastKnownTimeRemaining = timeRemainingInSession
            myLastKnownTimeRemainingTimeOfDay = timeOfDayUnix
        End If

        If myCurrentSessionStartTime < 0 Then
            Return Nothing
        End If

        Dim heartbeat = CreateHeartbeat(eTrackStatus.NoChange, timeOfDayUnix)

        Return {heartbeat}
    End Function

    ''' <summary>
    ''' Before the session start is known, returns a heartbeat with no times. Otherwise it advances
    ''' myLastHeartbeatTimeOfDay to the later of the stored and given times and reports session time
    ''' relative to the start; for example, start 1000 and time 1130 give 130. While the race is
    ''' finished, neither the clock nor time-to-go moves and time-to-go is -1; the same -1 applies
    ''' to a Finish status.
    ''' </summary>
    Private Function CreateHeartbeat(aTrackStatus As eTrackStatus, aTimeOfDayUnix As Double) As HeartbeatMessage
        If myCurrentSessionStartTime < 0 Then Return New HeartbeatMessage(aTrackStatus, -1, -1.0, Double.MaxValue, Double.MaxValue)

        Dim timeToGo As Double = -1

        If Not myIsRaceFinished Then
            myLastHeartbeatTimeOfDay = Math.Max(aTimeOfDayUnix, myLastHeartbeatTimeOfDay)
            If aTrackStatus <> eTrackStatus.Finish Then
                timeToGo = GetTimeToGo(myLastHeartbeatTimeOfDay)
            End If
        End If

        Return New HeartbeatMessage(aTrackStatus, -1, timeToGo, myLastHeartbeatTimeOfDay - myCurrentSessionStartTime, myLastHeartbeatTimeOfDay)
    End Function

    ''' <summary>
    ''' Counts down from the last server-reported remaining time when there is one: 600 reported at
    ''' 2000 gives 570 at 2030. Otherwise it counts down from the scheduled length since the session
    ''' start: length 3600, start 1000, now 1600 gives 3000. Both results are floored at 0, and the
    ''' result is -1 when neither source is known.
    ''' </summary>
    Private Function GetTimeToGo(aTimeOfDayUnix As Double) As Double
        'timeToGo is relative to the last time of day from the Red
        If myLastKnownTimeRemainingTimeOfDay >= 0 Then
            Return Math.Max(0, myLastKnownTimeRemaining - (aTimeOfDayUnix - myLastKnownTimeRemainingTimeOfDay))
        End If

        'We don't know how much time has elapsed since the last TTG info we got, so we don't know how long there is left!
        If myLengthTime = -1 Then Return -1.0

        'Use the time from GMST 
        Return Math.Max(0, myLengthTime - (aTimeOfDayUnix - myCurrentSessionStartTime))
    End Function

    ''' <summary>
    ''' Needs a timestamp and the session start. Every measurement is optional and is passed as null
    ''' when absent. Wind speed is converted from m/s to km/h (10 becomes 36), and air pressure is
    ''' divided by ten.
    ''' </summary>
    Private Function HandleWeatherMessage(ajObj As JObject) As BaseTimingMessage()
        Dim timeOfDayUnix As Double = ParseTimeInSeconds(ajObj("Timestamp"))
        If timeOfDayUnix = Double.MaxValue OrElse myCurrentSessionStartTime < 0 Then Return Nothing

        Dim timeOfWeather As Double = timeOfDayUnix - myCurrentSessionStartTime

        Dim windSpeed As Double? = ParseDecimalField(ajObj("WindSpeed"))
        If windSpeed IsNot Nothing Then windSpeed = windSpeed * 3.6 'Convert m/s to kph
        Dim airPressure As Double? = ParseDecimalField(ajObj("AirPressure"))
        If airPressure IsNot Nothing Then airPressure = airPressure / 10.0 'Convert puscal to hect. pascal

        Return {
            New WeatherTSMessage(timeOfWeather,
                                 timeOfDayUnix,
                                 windSpeed,
                                 ParseDecimalField(ajObj("WindDirection")),
                                 ParseDecimalField(ajObj("AirTemp")),
                                 airPressure,
                                 ParseDecimalField(ajObj("Humidity")),
                                 ParseDecimalField(ajObj("TrackTemp")),
                                 Nothing
            )
        }
    End Function

    ''' <summary>
    ''' Only cars whose CAN ID was mapped by an ActiveCompetitor message are reported; other points
    ''' return Nothing. The timestamp is shifted by the event UTC offset (an offset of 1 hour adds
    ''' 3600 s) and then throttled per car before becoming a CarGpsPointMessage.
    ''' </summary>
    Private Function HandleGpsMessage(ajObj As JObject) As BaseTimingMessage()

        If Not MessageHasRequiredFields(ajObj, {"ID", "Timestamp", "Latitude", "Longitude"}) Then Return Nothing

        Dim canID As String = CStr(ajObj("ID"))
        If Not myCanIDCarNumberCorrelation.ContainsKey(canID) Then Exit Function

        Dim latitude = ParseDecimalField(ajObj("Latitude"))
        Dim longitude = ParseDecimalField(ajObj("Longitude"))

        If latitude Is Nothing OrElse longitude Is Nothing Then Return Nothing

        Dim timeOfDayUnix = ParseTimeInSeconds(ajObj("Timestamp"))
        If timeOfDayUnix = Double.MaxValue Then Return Nothing

        'Apply the UTC offset, as the messages come through in GMT/UTC and the session start time is based on the PC time, 
        'so unless UTC offset is applied we end up with a massive lag between times

        timeOfDayUnix += (myUTCOffset * 3600)

        'New option that will ignore messages which are more frequent than a certain cut off
        If myGpsMaxRateHz > 0 AndAlso myLastGpsTimeByCanID.ContainsKey(canID) AndAlso timeOfDayUnix - myLastGpsTimeByCanID(canID) < (0.95 / myGpsMaxRateHz) Then
            'haven't had enough time between this message and the last one for this car
            Return Nothing
        End If

        ' Reached only by points that passed the rate check, so only accepted points update the
        ' per-car time. With a 5 Hz limit the minimum gap is 0.95 / 5 = 0.19 s: points 0.2 s apart
        ' pass, while points 0.1 s apart are dropped.
        myLastGpsTimeByCanID(canID) = timeOfDayUnix

        Dim gpsMessage = New Definitions.Communication.Messages.CarGpsPointMessage(UNIX_EPOCH.AddSeconds(timeOfDayUnix), myCanIDCarNumberCorrelation(canID), latitude.Value, longitude.Value, -1, True, False, "rgps")
        ' Session time is attached only when the session start is known; otherwise the point
        ' carries its absolute time alone.
        If myCurrentSessionStartTime >= 0 Then
            gpsMessage.SessionTime = timeOfDayUnix - myCurrentSessionStartTime
        End If

        Return {gpsMessage}
    End Function

#End Region

#Region "Static Data - Sector Definitions"

    ''' <summary>
    ''' True once the non-speed-trap sector list holds at least myMinimumNumberOfSectors entries.
    ''' Only ResetSectorDefinitions clears it.
    ''' </summary>
    Private myIsTrackDefinitionCompleted As Boolean

    ''' <summary>
    ''' Collects one sector or speed-trap definition. A SessionID that differs from the stored one
    ''' discards earlier definitions, except for the first session seen. A number in the name, such
    ''' as "Sector 3" giving 3, raises the expected count. An exact repeat changes nothing, while a
    ''' known ID with new values replaces the old entry and re-enters definition mode.
    ''' </summary>
    Private Sub HandleSectorMessage(ajObj As JObject)

        If Not MessageHasRequiredFields(ajObj, {"ID", "Name", "IsSpeedTrap", "Length", "StartPoint"}) Then Exit Sub

        Dim newSessionId As Integer
        If Integer.TryParse(GetStringField(ajObj, "SessionID"), newSessionId) AndAlso newSessionId <> mySectorDefinitionsSessionId Then
            If mySectorDefinitionsSessionId <> -1 Then ResetSectorDefinitions()
            mySectorDefinitionsSessionId = newSessionId
        End If

        Dim sectorID As String = CStr(ajObj("ID"))
        Dim sectorName As String = CStr(ajObj("Name"))
        Dim isSpeedTrap As Integer = CInt(ajObj("IsSpeedTrap"))
        Dim sectorLength As Double = CDbl(ajObj("Length"))
        Dim sectorStartPoint As Double = CDbl(ajObj("StartPoint"))

        Dim sectorNumber As Integer = Integer.MaxValue

        ' Lower-cased only to locate the word; Remove deletes those six letters from the original
        ' name. Names without a parseable number leave the expected count untouched.
        Dim sectorIndex As Integer = sectorName.ToLower.IndexOf("sector")

        If sectorIndex <> -1 Then
            Integer.TryParse(sectorName.Remove(sectorIndex, 6).Trim, sectorNumber)
        End If

        If sectorNumber > myMinimumNumberOfSectors AndAlso sectorNumber <> Integer.MaxValue Then
            myMinimumNumberOfSectors = sectorNumber
        End If

        Dim sectorDef As New SectorDefinition With {.SectorID = sectorID, .SectorName = sectorName, .SectorLength = sectorLength, .StartDistance = sectorStartPoint}

        Dim ListToAddTo As List(Of SectorDefinition) = If(isSpeedTrap = 0, mySectorDefinitions, mySpeedTrapDefinitions)

        If ListToAddTo.Contains(sectorDef) Then Exit Sub

        'Yes - some TSL feeds send duplicates....
        ListToAddTo.RemoveAll(Function(x) x.SectorID = sectorID)

        'New sector - add it
        ListToAddTo.Add(sectorDef)

        myIsInTrackDefinitionMode = True

        ' Speed traps never count toward completion or toward the summed length.
        If isSpeedTrap = 0 Then
            'Always make sure the track length is consistent!
            myTotalOfSectorsLengths = CInt(mySectorDefinitions.Sum(Function(x) x.SectorLength))

            ' Example: if names up to "Sector 3" have been seen and three sectors are held, the
            ' list is complete. Sectors without a number count toward the list size but not toward
            ' the expected number.
            If myMinimumNumberOfSectors <= mySectorDefinitions.Count Then
                myIsTrackDefinitionCompleted = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns definition collection to its starting state. The name maps built by
    ''' BuildTrackMessage stay as they are until the next build.
    ''' </summary>
    Private Sub ResetSectorDefinitions()
        mySectorDefinitions.Clear()
        mySpeedTrapDefinitions.Clear()
        myTotalOfSectorsLengths = 0
        myMinimumNumberOfSectors = 0
        myIsTrackDefinitionCompleted = False
        myIsInTrackDefinitionMode = False
    End Sub

    ''' <summary>
    ''' Orders sectors by start distance and names them S1..Sn; each runs from the previous sector's
    ''' ID to its own, and the first wraps round from the last. The last sector's ID becomes the
    ''' start/finish line. Example: IDs A, B, C at 0, 1200 and 2500 give S1 C to A, S2 A to B, S3 B
    ''' to C, with line C. Loops are indexed in this order: sectors, speed traps, PitIn, PitOut.
    ''' Errors are logged and return Nothing.
    ''' </summary>
    Private Function BuildTrackMessage() As AdvTrackInformationMessage

        Try

            mySpeedTrapIDNameCorrelation.Clear()
            mySectorIDNameCorrelation.Clear()

            Dim trackSectors As New List(Of SectorInfo)
            Dim trackLoops As New List(Of LoopInfo)

            Dim sortedDefs As IEnumerable(Of SectorDefinition) = mySectorDefinitions.OrderBy(Function(x) x.StartDistance)

            Dim [from] As Double = 0
            For i As Integer = 0 To sortedDefs.Count - 1
                ' Ends as the total of all sector lengths, which is passed on as the track length.
                [from] += sortedDefs(i).SectorLength
                Dim lastSectorId As String
                If i = 0 Then
                    lastSectorId = sortedDefs(sortedDefs.Count - 1).SectorID
                Else
                    lastSectorId = sortedDefs(i - 1).SectorID
                End If

                If i = sortedDefs.Count - 1 Then
                    mySFTimeLineName = sortedDefs(i).SectorID
                End If

                If Not mySectorIDNameCorrelation.ContainsKey(sortedDefs(i).SectorID) Then mySectorIDNameCorrelation.Add(sortedDefs(i).SectorID, "S" & i + 1)
                trackSectors.Add(New SectorInfo($"S{i + 1}",
                                            lastSectorId, sortedDefs(i).SectorID,
                                            sortedDefs(i).SectorLength, i = sortedDefs.Count - 1, i = 0))

                ' Sector loops are named by server ID, so Inter crossings, which carry that same
                ' ID, match them.
                trackLoops.Add(New LoopInfo(sortedDefs(i).SectorID, -1, trackLoops.Count, TrackDefinition.eLoopType.SectorLoop))
            Next

            'Handle the speed traps
            Dim trapInfoList As New List(Of SpeedTrapInfo)

            sortedDefs = mySpeedTrapDefinitions.OrderBy(Function(x) x.StartDistance)

            For i As Integer = 0 To sortedDefs.Count - 1
                If Not mySpeedTrapIDNameCorrelation.ContainsKey(sortedDefs(i).SectorID) Then mySpeedTrapIDNameCorrelation.Add(sortedDefs(i).SectorID, "Spd" & i + 1)
                trapInfoList.Add(New SpeedTrapInfo($"Spd{i + 1}", i))
                ' Speed-trap loops use the Spd name, which is the name Inter messages look up in
                ' mySpeedTrapIDNameCorrelation.
                trackLoops.Add(New LoopInfo($"Spd{i + 1}", -1, trackLoops.Count, TrackDefinition.eLoopType.SpeedTrap))
            Next

            'Generic loops at the end
            trackLoops.Add(New LoopInfo("PitIn", -1, trackLoops.Count, TrackDefinition.eLoopType.PitIn))
            trackLoops.Add(New LoopInfo("PitOut", -1, trackLoops.Count, TrackDefinition.eLoopType.PitOut))

            ' Marks the track as built for this session; ActiveSession clears the mark on a new
            ' ID.
            myIsTrackDefinedForSession = True

            'Add in the additional speed traps.
            For Each speedTrap In Me.myFeedManager.GetSpeedTraps
                ' Feed-manager speed traps are appended after the feed's own traps, without loop
                ' entries of their own.
                trapInfoList.Add(speedTrap)
            Next

            'Add in the additional sectors

            Dim additionalSectorList As New List(Of SectorInfo)

            ' Feed-manager sectors whose name is already taken are skipped, so each name appears
            ' once.
            For Each sector In myFeedManager.GetSectors
                If additionalSectorList.Any(Function(x) x.SectorName = sector.SectorName) = False Then
                    additionalSectorList.Add(sector)
                End If
            Next

            Return New AdvTrackInformationMessage(trackSectors, New List(Of SectorInfo), New List(Of SectorInfo),
                                                  trapInfoList, additionalSectorList, trackLoops,
                                                  "TSL Track", [from], 10, "", False)
        Catch ex As Exception
            logger.Error(ex, "{83395A56-132F-4720-8E29-F7F3D7FBD43E}", "Error building track message.")
        End Try

        Return Nothing
    End Function

#End Region

#Region "Competitor Message"

    ''' <summary>
    ''' Utility vehicles are ignored. A payload with only ID and CurrentDriver updates the driver in
    ''' the car. A full payload maps the competitor ID and CAN ID to the start number, works out the
    ''' class, and emits class, competitor and driver messages in that order.
    ''' </summary>
    Private Function HandleActiveCompetitorMessage(ajObj As JObject, aTimeOfReceipt As DateTime) As BaseTimingMessage()
        Dim isUtilityVehicle As JToken = ajObj("IsUtilityVehicle")

        If isUtilityVehicle IsNot Nothing AndAlso CStr(isUtilityVehicle) = "1" Then Return Nothing

        Dim returnValue As New List(Of BaseTimingMessage)

        If Not MessageHasRequiredFields(ajObj, {"ID", "StartNumber", "IsTeam"}) Then
            If Not MessageHasRequiredFields(ajObj, {"ID", "CurrentDriver"}) Then
                Return Nothing
            Else
                Dim currentDriver As String = CStr(ajObj("CurrentDriver"))
                Dim carID As String = CStr(ajObj("ID"))

                ' Driver names are known only from an earlier full payload. Without one, a full
                ' competitor list is requested and this update is dropped.
                If myDriverIDNameCorrelation.ContainsKey(currentDriver) AndAlso myCarIDNumberCorrelation.ContainsKey(carID) Then
                    myCarCurrentDriverID(myCarIDNumberCorrelation(carID)) = currentDriver
                    returnValue.Add(New DriverMessage("", myDriverIDNameCorrelation(currentDriver), myCarIDNumberCorrelation(carID), True))
                Else
                    RequestActiveCompetitorsMessage()
                End If

                Return returnValue.ToArray
            End If
        End If

        Dim carDBKey As String = CStr(ajObj("ID"))
        Dim carNumber As String = CStr(ajObj("StartNumber"))

        ' The first start number seen for an ID is kept; a later payload with a different number
        ' for the same ID leaves the map unchanged.
        If Not myCarIDNumberCorrelation.ContainsKey(carDBKey) Then myCarIDNumberCorrelation.Add(carDBKey, carNumber)

        Dim canID As String = GetStringField(ajObj, "CanID")

        ' A CAN ID that is empty or "0" creates no GPS mapping.
        If Not String.IsNullOrEmpty(canID) AndAlso canID <> "0" Then
            myCanIDCarNumberCorrelation(canID) = carNumber
        End If

        Dim isTeam As Integer = CInt(ajObj("IsTeam"))
        Dim carDesc As String = CStr(ajObj("Vehicle"))
        If carDesc Is Nothing Then carDesc = ""

        Dim category As String = "Unknown"

        ' SubClass wins over PrimaryClass, and slashes become hyphens, so "GT3/Pro" becomes
        ' "GT3-Pro".
        Dim classString = CStr(ajObj("SubClass"))
        If String.IsNullOrEmpty(classString) Then
            Dim primeClass = CStr(ajObj("PrimaryClass"))
            If Not String.IsNullOrEmpty(primeClass) Then
                category = primeClass
            End If
        Else
            category = classString.Trim()
        End If
        category = category.Replace("/", "-")

        Dim driverMessages As New List(Of DriverMessage)

        Dim teamName As String = ""
        If isTeam = 1 Then
            teamName = CStr(ajObj("TeamName"))
            If teamName Is Nothing Then teamName = ""

            ' -1 means the payload named no current driver.
            Dim currentDriver As Integer = -1
            If ajObj("CurrentDriver") IsNot Nothing Then currentDriver = CInt(ajObj("CurrentDriver"))
            Dim drivers As JArray = ajObj("Drivers")
            If drivers IsNot Nothing Then
                For Each driver As JObject In drivers.Children
                    If MessageHasRequiredFields(driver, {"LastName", "ID"}) Then

                        Dim firstName As String = CStr(driver("LastName"))
                        Dim lastName As String = CStr(driver("FirstName"))

                        Dim driverName As String
                        If lastName Is Nothing Then
                            driverName = firstName
                        Else
                            driverName = lastName & " " & firstName
                        End If

                        Dim logo = ""
                        If driver("FIAColour") IsNot Nothing Then logo = driver("FIAColour").ToString

                        Dim driverId As Integer = CInt(driver("ID"))
                        ' The driver whose ID equals the current-driver ID is marked as in the
                        ' car.
                        Dim inCar As Boolean = driverId = currentDriver

                        driverMessages.Add(New DriverMessage("", driverName, carNumber, logo, inCar))
                        ' Keys are the numeric ID as text, and an existing entry keeps its first
                        ' name.
                        If Not myDriverIDNameCorrelation.ContainsKey(driverId) Then
                            myDriverIDNameCorrelation.Add(driverId, driverName)
                        End If
                    End If
                Next
            End If

            ' With no current driver, the first listed driver is marked as in the car. With one,
            ' its ID is recorded, so a later announcement of the same driver is suppressed.
            If currentDriver = -1 AndAlso driverMessages.Count > 0 Then
                driverMessages(0).IsInCar = True
            ElseIf currentDriver <> -1 Then
                myCarCurrentDriverID(carNumber) = currentDriver.ToString
            End If

            ' The line-up of a car in the pit lane is released at pit out, or at an in-pit lap
            ' when the start/finish line is at pit in. A newer line-up replaces any older delayed
            ' one.
            If listCarsInPits.Contains(carNumber) Then
                'We need to delay the driver changes until the pit out instead.
                delayedBaseTimingMessages(carNumber) = New List(Of DriverMessage)(driverMessages)
                driverMessages.Clear()
            End If
        ElseIf MessageHasRequiredFields(ajObj, {"LastName"}) Then

            Dim firstName As String = CStr(ajObj("LastName"))
            Dim lastName As String = CStr(ajObj("FirstName"))

            Dim driverName As String
            If lastName Is Nothing Then
                driverName = firstName
            Else
                driverName = lastName & " " & firstName
            End If

            ' A single-driver entry is always marked as in the car and is not deferred while the
            ' car is in the pits.
            driverMessages.Add(New DriverMessage("", driverName, carNumber, True))
        End If

        ' Known classes are renamed through the alias table, falling back to the class itself, and
        ' are announced before the competitor that uses them.
        If category <> "Unknown" Then
            category = myCategoryAlias.GetCategoryDescription(category, category)
            returnValue.Add(New ClassInformationMessage(category, category))
        End If

        returnValue.Add(
            New CompetitorMessage(carNumber, carNumber, 0, 10, category, teamName, carDesc)
            )

        returnValue.AddRange(driverMessages)
        Return returnValue.ToArray()
    End Function

#End Region

#Region "Car Position Updates - Laps, PitIn, PitOut"

    ''' <summary>
    ''' Needs the session start and a known competitor. The passing time becomes session time, and a
    ''' repeat of an already-handled crossing is dropped. After the finish, each car's first lap is
    ''' kept and the car is then frozen. The output order is heartbeat, then any driver change, then
    ''' the crossing.
    ''' </summary>
    Private Function HandleLapMessage(ajObj As JObject, aTimeOfReceipt As DateTime) As BaseTimingMessage()
        If Not MessageHasRequiredFields(ajObj, {"CompetitorID", "PassingTime", "LapTime"}) Then Return Nothing

        If myCurrentSessionStartTime < 0 Then Return Nothing

        Dim compKey As String = CStr(ajObj("CompetitorID"))

        Dim timeOfCrossing As Double = ParseTimeInSeconds(ajObj("PassingTime"))

        If timeOfCrossing = Double.MaxValue Then Return Nothing

        If Not myCarIDNumberCorrelation.ContainsKey(compKey) Then
            'Force an update of the active competitor details
            RequestActiveCompetitorsMessage()
            Return Nothing
        End If

        Dim carNumber = myCarIDNumberCorrelation(compKey)

        'Check we haven't recorded a time crossing for this car at this time before!
        If Not myCarCrossingsLookUp.ContainsKey(carNumber) Then myCarCrossingsLookUp(carNumber) = New HashSet(Of Double)

        ' Checked before the finish is applied, so the finishing lap itself passes and only laps
        ' after it are dropped.
        If myListOfCarsThatCrossedTheChequeredFlag.Contains(carNumber) Then Return Nothing

        If myIsRaceFinished Then
            myListOfCarsThatCrossedTheChequeredFlag.Add(carNumber)
        End If

        Dim timeOfCrossingSessionTime As Double = timeOfCrossing - myCurrentSessionStartTime

        ' Uses exact equality on session seconds, so only a repeat carrying the identical
        ' PassingTime is caught.
        If myCarCrossingsLookUp(carNumber).Contains(timeOfCrossingSessionTime) Then Return Nothing

        myCarCrossingsLookUp(carNumber).Add(timeOfCrossingSessionTime)

        Dim returnValue As New List(Of BaseTimingMessage)

        ' A heartbeat at the passing time advances the session clock and time-to-go with every
        ' crossing.
        returnValue.Add(CreateHeartbeat(eTrackStatus.NoChange, timeOfCrossing))

        Dim LapTime As Double = ParseTimeInSeconds(ajObj("LapTime"))

        Dim isInPit As Boolean = IsBooleanFieldTrue(ajObj, "InPit")

        ' With the start/finish line at pit in, HandlePitInMessage has already emitted a crossing
        ' for this passing, so only the delayed driver line-up is released here.
        If isInPit AndAlso mySFAtPitIn Then
            'Process the delayed driver messages
            returnValue.AddRange(FlushDelayedDriverMessages(carNumber))
            Return returnValue.ToArray
        End If

        Dim driverInfo = GetDriverInCarMessage(carNumber, GetStringField(ajObj, "DriverID"))
        If driverInfo IsNot Nothing Then returnValue.Add(driverInfo)

        returnValue.Add(New BasicTimeCrossingMessage(carNumber, LapTime, timeOfCrossingSessionTime, isInPit, False, timeOfCrossing))

        ' A lap ending in the pit lane also releases a deferred line-up, but the car stays in
        ' listCarsInPits until PitOut.
        If isInPit Then
            'Process the delayed driver messages
            returnValue.AddRange(FlushDelayedDriverMessages(carNumber))
        End If

        Return returnValue.ToArray

    End Function

    ''' <summary>
    ''' Reports sector-line and speed-trap passings for a known competitor once the session start is
    ''' known. A message may carry a sector part, a speed part or both. Each part yields a sector or
    ''' speed-trap message, a matching loop crossing, and any messages the feed manager derives from
    ''' the named loop.
    ''' </summary>
    Private Function HandleInterMessage(ajObj As JObject, aTimeOfReceipt As DateTime) As BaseTimingMessage()
        If Not MessageHasRequiredFields(ajObj, {"CompetitorID", "PassingTime"}) Then Return Nothing

        If myCurrentSessionStartTime < 0 Then Return Nothing

        Dim compKey As String = CStr(ajObj("CompetitorID"))

        If Not myCarIDNumberCorrelation.ContainsKey(compKey) Then
            'Force an update of the active competitor details
            RequestActiveCompetitorsMessage()
            Return Nothing
        End If

        ' No speed traps yet is taken as a sign that definitions were never received, so they are
        ' requested again, subject to throttling.
        If mySpeedTrapDefinitions.Count = 0 Then
            RequestSectorDefinitionsMessage()
        End If

        Dim carNumber = myCarIDNumberCorrelation(compKey)

        If myListOfCarsThatCrossedTheChequeredFlag.Contains(carNumber) Then Return Nothing

        Dim timeOfCrossing As Double = ParseTimeInSeconds(ajObj("PassingTime"))
        If timeOfCrossing = Double.MaxValue Then Return Nothing

        Dim timeOfCrossingSessionTime As Double = timeOfCrossing - myCurrentSessionStartTime
        Dim returnValue As New List(Of BaseTimingMessage)

        returnValue.Add(CreateHeartbeat(eTrackStatus.NoChange, timeOfCrossing))

        If MessageHasRequiredFields(ajObj, {"SectorID"}) Then

            Dim sectorID As String = CStr(ajObj("SectorID"))

            Dim sectorName As String = Nothing
            ' An unknown sector ID still produces crossings under the raw ID, but without an
            ' S-name the feed manager is not told about it.
            If Not mySectorIDNameCorrelation.ContainsKey(sectorID) Then
                RequestSectorDefinitionsMessage()
            Else
                sectorName = mySectorIDNameCorrelation(sectorID)
            End If

            Dim SectorTime As Double = ParseTimeInSeconds(ajObj("SectorTime"))
            If SectorTime = Double.MaxValue Then SectorTime = -1 'not needed for sector eithers

            ' The crossing is flagged as a start/finish crossing when the ID is the last sector's
            ' ID, as chosen by BuildTrackMessage.
            returnValue.Add(New AdvSectorTimeLineCrossing(carNumber, sectorID, timeOfCrossing, SectorTime, sectorID = mySFTimeLineName, timeOfCrossingSessionTime, False))

            'Spoof a loop crossing message
            returnValue.Add(New LoopCrossingMessage(carNumber, sectorID, timeOfCrossing, timeOfCrossingSessionTime, sectorID = mySFTimeLineName))

            'send out an external loop message as well 
            If sectorName IsNot Nothing Then returnValue.AddRange(myFeedManager.ProcessExternalLoopCrossing(carNumber, sectorName, 0, timeOfCrossingSessionTime))

        End If

        ' All three speed fields must be present. Speeds are converted from m/s to km/h (50
        ' becomes 180). A missing best speed counts as 0, and a missing current speed suppresses
        ' only the SpeedTrapCrossingMessage.
        If MessageHasRequiredFields(ajObj, {"SpeedTrapID", "Speed", "BestSpeed"}) Then

            Dim speedID As String = CStr(ajObj("SpeedTrapID"))
            Dim speedReading As Double = ParseSpeedInKph(ajObj("Speed"))
            Dim bestSpeed As Double = ParseSpeedInKph(ajObj("BestSpeed"))
            If bestSpeed < 0 Then bestSpeed = 0

            ' Traps that are not in the map built by BuildTrackMessage are ignored entirely.
            If mySpeedTrapIDNameCorrelation.ContainsKey(speedID) Then

                If speedReading >= 0 Then
                    'Send out an actual speed trap crossing message as well.
                    returnValue.Add(New SpeedTrapCrossingMessage(carNumber, mySpeedTrapIDNameCorrelation(speedID), speedReading, bestSpeed, -1, timeOfCrossingSessionTime, True))
                End If

                returnValue.Add(New LoopCrossingMessage(carNumber, mySpeedTrapIDNameCorrelation(speedID), timeOfCrossing, timeOfCrossingSessionTime, False))
                returnValue.AddRange(myFeedManager.ProcessExternalLoopCrossing(carNumber, mySpeedTrapIDNameCorrelation(speedID), 0, timeOfCrossingSessionTime))
            End If

        End If

        Return returnValue.ToArray
    End Function

    ''' <summary>
    ''' Marks the car as in the pits and reports, in order: any driver-in change, the pit entry, a
    ''' PitIn loop crossing and the feed-manager messages. With "SF At Pit In" it also adds a
    ''' crossing whose lap time is Double.MaxValue.
    ''' </summary>
    Private Function HandlePitInMessage(ajObj As JObject, aTimeOfReceipt As DateTime) As BaseTimingMessage()
        If Not MessageHasRequiredFields(ajObj, {"CompetitorID", "PassingTime"}) Then Return Nothing

        If myCurrentSessionStartTime < 0 Then Return Nothing

        Dim compKey As String = CStr(ajObj("CompetitorID"))

        If Not myCarIDNumberCorrelation.ContainsKey(compKey) Then
            'Force an update of the active competitor details
            RequestActiveCompetitorsMessage()
            Return Nothing
        End If
        Dim carNumber As String = myCarIDNumberCorrelation(compKey)

        Dim timeInPit As Double = ParseTimeInSeconds(ajObj("PassingTime"))
        If timeInPit = Double.MaxValue Then Return Nothing
        Dim timeOfDayInPitSessionTime As Double = timeInPit - myCurrentSessionStartTime

        ' A second PitIn does not add the car twice.
        If Not listCarsInPits.Contains(carNumber) Then listCarsInPits.Add(carNumber)
        Dim returnValue As New List(Of BaseTimingMessage)

        returnValue.Add(CreateHeartbeat(eTrackStatus.NoChange, timeInPit))

        Dim driverMsg = GetDriverInCarMessage(carNumber, GetStringField(ajObj, "DriverInID"))
        If driverMsg IsNot Nothing Then returnValue.Add(driverMsg)

        returnValue.Add(New PitInMessage(carNumber, timeOfDayInPitSessionTime, timeInPit))
        returnValue.Add(New LoopCrossingMessage(carNumber, "PitIn", timeInPit, timeOfDayInPitSessionTime, False))
        returnValue.AddRange(myFeedManager.ProcessExternalLoopCrossing(carNumber, "PitIn", 0, timeOfDayInPitSessionTime))
        If mySFAtPitIn Then
            'Spoof a BasicTimeCrossingMessage - this is done so that the SF line messages can always be used to mark the start of the lap
            'even though no real time line crossing message is passed in 
            returnValue.Add(New BasicTimeCrossingMessage(carNumber, Double.MaxValue, timeOfDayInPitSessionTime, True, False, timeInPit))
        End If

        Return returnValue.ToArray()
    End Function

    ''' <summary>
    ''' Reports the pit exit with the stop time (Double.MaxValue when absent), a PitOut loop
    ''' crossing and the feed-manager messages. It then clears the in-pit mark and releases the
    ''' deferred line-up before the driver-out change. GetDriverInCarMessage skips that change if
    ''' the driver is already recorded as in the car.
    ''' </summary>
    Private Function HandlePitOutMessage(ajObj As JObject, aTimeOfReceipt As DateTime) As BaseTimingMessage()
        Dim returnValue As New List(Of BaseTimingMessage)

        If Not MessageHasRequiredFields(ajObj, {"CompetitorID", "PassingTime"}) Then Return Nothing

        If myCurrentSessionStartTime < 0 Then Return Nothing

        Dim compKey As String = CStr(ajObj("CompetitorID"))

        If Not myCarIDNumberCorrelation.ContainsKey(compKey) Then
            'Force an update of the active competitor details
            RequestActiveCompetitorsMessage()
            Return Nothing
        End If
        Dim carNumber As String = myCarIDNumberCorrelation(compKey)

        Dim timeInPit As Double = ParseTimeInSeconds(ajObj("PassingTime"))
        If timeInPit = Double.MaxValue Then Return Nothing
        Dim timeOfDayInPitOutSessionTime As Double = timeInPit - myCurrentSessionStartTime

        Dim pitStopTime As Double = ParseTimeInSeconds(ajObj("PitStopTime"))
        returnValue.Add(CreateHeartbeat(eTrackStatus.NoChange, timeInPit))
        returnValue.Add(New PitOutMessage(carNumber, timeOfDayInPitOutSessionTime, pitStopTime, timeInPit))
        returnValue.Add(New LoopCrossingMessage(carNumber, "PitOut", timeInPit, timeOfDayInPitOutSessionTime, False))
        returnValue.AddRange(myFeedManager.ProcessExternalLoopCrossing(carNumber, "PitOut", 0, timeOfDayInPitOutSessionTime))

        If listCarsInPits.Contains(carNumber) Then listCarsInPits.Remove(carNumber)

        'Process the delayed driver messages
        returnValue.AddRange(FlushDelayedDriverMessages(carNumber))

        Dim driverMsg = GetDriverInCarMessage(carNumber, GetStringField(ajObj, "DriverOutID"))
        If driverMsg IsNot Nothing Then returnValue.Add(driverMsg)

        Return returnValue.ToArray()
    End Function

    ''' <summary>
    ''' Returns and empties the deferred line-up for a car. The key stays with an empty list, so a
    ''' second flush returns nothing.
    ''' </summary>
    Private Function FlushDelayedDriverMessages(aCarNumber As String) As List(Of BaseTimingMessage)
        Dim returnValue As New List(Of BaseTimingMessage)
        If delayedBaseTimingMessages.ContainsKey(aCarNumber) Then
            returnValue.AddRange(delayedBaseTimingMessages(aCarNumber))
            delayedBaseTimingMessages(aCarNumber).Clear()
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Returns a DriverMessage only when the driver ID is known and differs from the one recorded
    ''' for the car, and records the new ID. Empty IDs give Nothing, and unknown IDs trigger a
    ''' throttled competitor request.
    ''' </summary>
    Private Function GetDriverInCarMessage(aCarNumber As String, aDriverID As String) As DriverMessage
        If String.IsNullOrEmpty(aDriverID) Then Return Nothing

        If Not myDriverIDNameCorrelation.ContainsKey(aDriverID) Then
            RequestActiveCompetitorsMessage()
            'Force an update of the driver in car 
            Return Nothing
        End If
        If myCarCurrentDriverID.ContainsKey(aCarNumber) AndAlso myCarCurrentDriverID(aCarNumber) = aDriverID Then Return Nothing

        myCarCurrentDriverID(aCarNumber) = aDriverID
        Return New DriverMessage("", myDriverIDNameCorrelation(aDriverID), aCarNumber, True)
    End Function

#End Region

#Region "Data Manipulation Methods"
    ''' <summary>
    ''' Checks presence only: a key whose JSON value is null still counts as present, so callers
    ''' that convert with CStr can receive Nothing.
    ''' </summary>
    Private Function MessageHasRequiredFields(ajObj As JObject, aFields As String()) As Boolean
        For Each str As String In aFields
            If ajObj(str) Is Nothing Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing or JSON-null field; otherwise it returns the token's text,
    ''' with numbers in their JSON form.
    ''' </summary>
    Private Function GetStringField(ajObj As JObject, aFieldName As String) As String
        Dim field As JToken = ajObj(aFieldName)

        If field Is Nothing OrElse field.Type = JTokenType.Null Then Return Nothing

        Return field.ToString()
    End Function

    ''' <summary>
    ''' Accepts "1" or "true" in any case; anything else, including absence, is false.
    ''' </summary>
    Private Function IsBooleanFieldTrue(ajObj As JObject, aFieldName As String) As Boolean

        Dim FieldString As String = GetStringField(ajObj, aFieldName)

        If FieldString Is Nothing Then Return False

        Return FieldString = "1" OrElse FieldString.ToLower = "true"
    End Function

    ''' <summary>
    ''' Converts a microsecond value to seconds, so 1500000 becomes 1.5. A missing or null token,
    ''' the Long.MaxValue sentinel and unparseable text all return Double.MaxValue, which callers
    ''' either test for or pass on as the no-value marker.
    ''' </summary>
    Private Function ParseTimeInSeconds(aToken As JToken) As Double
        If aToken Is Nothing OrElse aToken.Type = JTokenType.Null Then Return Double.MaxValue

        Dim timeString As String = aToken.ToString

        If timeString = NO_DATA_VALUE Then Return Double.MaxValue

        Dim timeAsDouble As Double = StringFunctions.ParseStringAsDouble(timeString)

        If Double.IsNaN(timeAsDouble) Then Return Double.MaxValue

        Return timeAsDouble / 1000000
    End Function

    ''' <summary>
    ''' Same absence rules as ParseTimeInSeconds, but the number is returned unscaled, and Nothing
    ''' takes the place of the marker.
    ''' </summary>
    Private Function ParseDecimalField(aToken As JToken) As Double?
        If aToken Is Nothing OrElse aToken.Type = JTokenType.Null Then Return Nothing

        Dim valueString As String = aToken.ToString

        If valueString = NO_DATA_VALUE Then Return Nothing

        Dim valueAsDouble As Double = StringFunctions.ParseStringAsDouble(valueString)

        If Double.IsNaN(valueAsDouble) Then Return Nothing

        Return valueAsDouble
    End Function

    ''' <summary>
    ''' Converts metres per second to km/h, so 25 becomes 90. Absent or negative values give -1.
    ''' </summary>
    Private Function ParseSpeedInKph(aToken As JToken) As Double
        Dim dValue = ParseDecimalField(aToken)

        If dValue Is Nothing OrElse dValue.Value < 0 Then Return -1

        Return dValue.Value * 3.6 'Convert mps to kph
    End Function

#End Region

#Region "Interface Methods"
    ''' <summary>
    ''' Replays a recorded file line by line through ProcessStream, so it shares the partial-line
    ''' buffer and all session state with live parsing. The file is split on CRLF and each line is
    ''' trimmed. Blank lines and lines starting with "!!!" are skipped.
    ''' </summary>
    Public Function ParseFile(ByVal aFilePath As String) As BaseTimingMessage() Implements ITextReplayTSMessageParser.ParseFile

        Dim returnValue As New List(Of BaseTimingMessage)

        Dim allLines() As String
        Using sr = File.OpenText(aFilePath)
            allLines = sr.ReadToEnd.Split(vbCrLf, StringSplitOptions.None)
        End Using

        For i As Integer = 0 To allLines.Count - 1
            allLines(i) = allLines(i).Trim
        Next

        For x As Integer = 0 To allLines.Count - 1
            If allLines(x).StartsWith("!!!") OrElse allLines(x).Length = 0 Then Continue For

            Dim proccessString As String = allLines(x)
            ' The terminator is restored only when the next non-blank line starts a new SI-framed
            ' message, or when this is the last line. Otherwise the line stays in the buffer and
            ' is joined directly to the next one, which rebuilds a message that was wrapped across
            ' lines.
            If IsFollowedByNewMessage(allLines, x) Then proccessString &= vbCr

            Dim MessagesToAdd() As BaseTimingMessage = ProcessStream(proccessString, "")

            If MessagesToAdd IsNot Nothing Then
                returnValue.AddRange(MessagesToAdd)
            End If
        Next

        Return returnValue.ToArray
    End Function

    ''' <summary>
    ''' Looks only at the first non-blank line after anIndex. When none is left it returns True, so
    ''' the final line is terminated.
    ''' </summary>
    Private Function IsFollowedByNewMessage(aLines As String(), anIndex As Integer) As Boolean
        Dim testIndex = anIndex + 1
        For i As Integer = testIndex To aLines.Count - 1
            If aLines(i).Length > 0 Then
                Return aLines(i).StartsWith(ControlCharacters.SI)
            End If
        Next

        'Relevant when reading from a database
        Return True
    End Function

    ''' <summary>
    ''' Returns the index of whichever comes first: a lap or sector crossing, or a GPS point marked
    ''' valid for replay timing. Returns 0, meaning replay from the start, when there is none.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(completeMessageList As List(Of BaseTimingMessage)) As Integer Implements ITextReplayTSMessageParser.FastForwardToBeginningOfSession

        For i As Integer = 0 To completeMessageList.Count - 1
            If TypeOf completeMessageList(i) Is BasicTimeCrossingMessage OrElse
                    TypeOf completeMessageList(i) Is AdvSectorTimeLineCrossing Then

                Return i
            ElseIf TypeOf completeMessageList(i) Is Definitions.Communication.Messages.CarGpsPointMessage AndAlso DirectCast(completeMessageList(i), Definitions.Communication.Messages.CarGpsPointMessage).ValidForReplayTimeCalculation Then
                Return i
            End If
        Next

        Return 0
    End Function

    Public Sub HandleSocketConnectionEnded() Implements Definitions.Communication.ISocketTSMessageParser.HandleSocketConnectionEnded

    End Sub
#End Region

End Class
