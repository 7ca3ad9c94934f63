Imports System.Reflection
Imports BeldeVel.Core.Logging
Imports BeldeVel.Core.NETStandard
Imports BeldeVel.Core.NETStandard.Logging
Imports BeldeVel.Core.NETStandard.Communication
Imports BeldeVel.Core.NETStandard.Serialization
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication.Implementation.Messages
Imports BrivoVik.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Communication.Serialization
Imports GalveZa.Core.Definitions.Communication.Messages
Imports Newtonsoft.Json

Public Class CommunicationServer

  Private Shared _metrics As MetricsLogger = NLog.LogManager.GetLogger("MetricsLogger", GetType(MetricsLogger))
  Private Shared _logger As ExtendedLogger = NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger))
  ''' <summary>
  ''' TypeNameHandling.All writes .NET type names into the JSON. This setting is used only on the V1
  ''' AdvTrackInformationMessage path.
  ''' </summary>
  Private Shared mySerializerSettings As New JsonSerializerSettings() With {.TypeNameHandling = TypeNameHandling.All}

  ' Property overrides for backward compatibility with old Newtonsoft Json-based clients.
  ' Format: "TypeName.PropertyName"
  '
  ' STP clients (up to and including v5) connect to this server via the Old JSON path (v1/v2/v3).
  '   v1 = legacy V1 text protocol (old STP)
  '   v2 = JSON / Newtonsoft-based (clients connecting via the Old JSON path, up to v5)
  '   v3 = client explicitly migrated to use the modern JSON technique
  '   v4+ = all new branches (STP v5.1+) — never use Newtonsoft; modern JSON serializer
  Private Shared ReadOnly LegacyPropertyNameOverrides As New HashSet(Of String)(StringComparer.Ordinal) From {
      "AdvTrackInformationMessage.ListOfNonTrackSectors",
      "AdvTrackInformationMessage.NumberOfCorners",
      "AdvTrackInformationMessage.OnTrackLoops",
      "AdvTrackInformationMessage.OrderedListOfInPitSectors",
      "AdvTrackInformationMessage.OrderedListOfOnTrackSectors",
      "AdvTrackInformationMessage.OrderedListOfSpeedTraps",
      "AdvTrackInformationMessage.OrderedListOfTopSpeedSectors",
      "AdvTrackInformationMessage.PitStartFinishTimeStrip",
      "AdvTrackInformationMessage.TrackLength",
      "AdvTrackInformationMessage.TrackName",
      "AttackModeMessage.CarID",
      "AttackModeMessage.IsActive",
      "BasicTowInformationMessage.CarID",
      "BasicTowInformationMessage.NonTowBestLapNumber",
      "BasicTowInformationMessage.NonTowBestLapTime",
      "BasicTowInformationMessage.NonTowPosition",
      "BulkTimingMessage.AllMessages",
      "BulkTimingMessage.ShouldReset",
      "CarTrackDistanceMessage.CarID",
      "CarTrackDistanceMessage.IsSafetyCar",
      "CarTrackDistanceMessage.TrackDistance",
      "ChampionshipPointsMessage.CarId",
      "ChampionshipPointsMessage.DriverPoints",
      "ChampionshipPointsMessage.DriverPointsBefore",
      "ChampionshipPointsMessage.DriverPointsThisRace",
      "ChampionshipPointsMessage.TeamPoints",
      "ChampionshipPointsMessage.TeamPointsBefore",
      "ChampionshipPointsMessage.TeamPointsThisRace",
      "ClassInformationMessage.ClassDescription",
      "ClassInformationMessage.ClassID",
      "ClearPitStopFlagMessage.CarID",
      "CompetitorMessage.CarColour",
      "CompetitorMessage.CarMake",
      "CompetitorMessage.CategoryID",
      "CompetitorMessage.CompetitorID",
      "CompetitorMessage.CompetitorNumber",
      "CompetitorMessage.ReportName",
      "CompetitorMessage.Status",
      "CompetitorMessage.TeamName",
      "CompetitorMessage.TransponderNumber",
      "DeletedLapMessage.CarID",
      "DeletedLapMessage.LapNumber",
      "DeletedLapMessage.SessionTime",
      "DeletedLapMessage.TimeOfDay",
      "DriverUpdateMessage.CarID",
      "DriverUpdateMessage.DriverIndex",
      "DriverUpdateMessage.LastName",
      "DriverUpdateMessage.SessionTime",
      "EventMessage.EventName",
      "GeneralRaceControlMessage.DayTime",
      "GeneralRaceControlMessage.MessageReceivedTime",
      "GeneralRaceControlMessage.MessageString",
      "GeneralRaceControlMessage.ValidForReplayTimeCalculation",
      "IndyCarQualifyingMessage.AttemptNumber",
      "IndyCarQualifyingMessage.CarId",
      "IndyCarQualifyingMessage.Lap1DiffToLeader",
      "IndyCarQualifyingMessage.Lap1QualifyingMessage",
      "IndyCarQualifyingMessage.Lap1QualifyingTime",
      "IndyCarQualifyingMessage.Lap2DiffToLeader",
      "IndyCarQualifyingMessage.Lap2QualifyingMessage",
      "IndyCarQualifyingMessage.Lap2QualifyingTime",
      "IndyCarQualifyingMessage.Lap3QualifyingTime",
      "IndyCarQualifyingMessage.Lap4QualifyingTime",
      "IndyCarQualifyingMessage.Position",
      "IndyCarQualifyingMessage.Position2",
      "IndyCarQualifyingMessage.TotalQualifyingTime",
      "IndyCarQualifyingMessage.WarmupTime",
      "JokerMessage.CarID",
      "JokerMessage.LapNumber",
      "KilowattMessage.CarID",
      "KilowattMessage.PowerMode",
      "KilowattMessage.TimeInDay",
      "KilowattMessage.TimeInSession",
      "LapsLedMessage.CarId",
      "LapsLedMessage.LapsLed",
      "PitCommitBlendMessage.CarID",
      "PitCommitBlendMessage.ElapsedTime",
      "PitCommitBlendMessage.PitCommitAction",
      "PitInMessage.CarID",
      "PitInMessage.ForcePitInOnRaceSessions",
      "PitInMessage.LapNumber",
      "PitInMessage.TimeInDay",
      "PitInMessage.TimeInSession",
      "PitOutMessage.CarID",
      "PitOutMessage.PitTime",
      "PitOutMessage.TimeOutDay",
      "PitOutMessage.TimeOutSession",
      "PositionUpdateMessage.CarID",
      "PositionUpdateMessage.ClassPosition",
      "PositionUpdateMessage.FixedPosition",
      "PositionUpdateMessage.OverallPosition",
      "PushToPassMessage.CarID",
      "PushToPassMessage.PushToPassActive",
      "PushToPassMessage.RemainingPushToPass",
      "PushToPassMessage.RemainingPushToPassInCurrentEvent",
      "PushToPassMessage.TimeInSession",
      "RawTextMessage.MessageString",
      "RawTextMessage.SocketId",
      "SafetyCarMessage.IsInPitLane",
      "SafetyCarMessage.IsLeMans",
      "SafetyCarMessage.IsPitIn",
      "SafetyCarMessage.SafetyCarNumber",
      "SafetyCarMessage.TimelineCrossingSessionTime",
      "SafetyCarMessage.TimelineCrossingTimeOfDay",
      "SafetyCarMessage.TimelineNumber",
      "SectorTimeResultsUpdateMessage.BestLapIn",
      "SectorTimeResultsUpdateMessage.BestSectorTime",
      "SectorTimeResultsUpdateMessage.CarID",
      "SectorTimeResultsUpdateMessage.LastElapsedTime",
      "SectorTimeResultsUpdateMessage.LastSectorTime",
      "SectorTimeResultsUpdateMessage.SectorName",
      "SessionInfoMessage.NumberOfLaps",
      "SessionInfoMessage.ProtocolID",
      "SessionInfoMessage.RaceLengthMode",
      "SessionInfoMessage.RedMaxSeconds",
      "SessionInfoMessage.SessionDescription",
      "SessionInfoMessage.SessionID",
      "SessionInfoMessage.SessionLength",
      "SessionInfoMessage.SessionStartTime",
      "SessionInfoMessage.SessionTimeOfDayMode",
      "SessionInfoMessage.SessionType",
      "SessionInfoMessage.UTCOffset",
      "SessionResultsUpdateMessage.CarID",
      "SessionResultsUpdateMessage.ElapsedTime",
      "SessionResultsUpdateMessage.IsRaceResultMessage",
      "SessionResultsUpdateMessage.LapNumber",
      "SessionResultsUpdateMessage.ResultTime",
      "SignallingMessage.SignallingType",
      "SignallingMessage.Status",
      "StintTyresMessage.CarID",
      "StintTyresMessage.StintTyreSet",
      "TimingFeedResultsMessage.BestLapTime",
      "TimingFeedResultsMessage.CarId",
      "TimingFeedResultsMessage.GapToClassLeader",
      "TimingFeedResultsMessage.GapToLeader",
      "TimingFeedResultsMessage.Position",
      "TimingFeedResultsMessage.PositionInClass",
      "TopSpeedResultsUpdateMessage.BestLapIn",
      "TopSpeedResultsUpdateMessage.BestSpeed",
      "TopSpeedResultsUpdateMessage.CarID",
      "TopSpeedResultsUpdateMessage.LastSpeed",
      "TopSpeedResultsUpdateMessage.SpeedTrapName",
      "TrackLimitsWarningMessage.CarID",
      "TrackLimitsWarningMessage.Comment",
      "TrackLimitsWarningMessage.DayTime",
      "TrackLimitsWarningMessage.Location",
      "TrackLimitsWarningMessage.Reset",
      "TrackLimitsWarningMessage.SessionTime",
      "TrackLimitsWarningMessage.WarningType",
      "TrackSectorStatusMessage.SessionTime",
      "TrackSectorStatusMessage.ZoneName",
      "TrackSectorStatusMessage.ZoneStatus",
      "WeatherTSMessage.AirPressure",
      "WeatherTSMessage.AirTemperature",
      "WeatherTSMessage.Humidity",
      "WeatherTSMessage.Location",
      "WeatherTSMessage.SessionTime",
      "WeatherTSMessage.TimeOfDay",
      "WeatherTSMessage.TrackLineTemperatures",
      "WeatherTSMessage.TrackTemperature",
      "WeatherTSMessage.WindDirection",
      "WeatherTSMessage.WindSpeed"
  }

  ''' <summary>
  ''' Built once on first use of the class. The ForceLegacyPropertyNames modifier reads
  ''' LegacyPropertyNameOverrides, and shared initializers run in declaration order, so keep that
  ''' set declared above this field.
  ''' </summary>
  Private Shared ReadOnly _legacyMessageSerializer As IMessageSerializer(Of BaseTimingMessage) = CreateLegacyMessageSerializer()

  Public Property IsStarted As Boolean

  Public Sub New(aPortNumber As Integer, aGetAllMessages As Func(Of Integer, IEnumerable(Of String)))

    ' Precompute simple heartbeat message for each version to prevent future bugs
    ' But it must be done BEFORE we create the sockets, which can lead to HB being
    ' requested on each port before the heartbeats are initialized
    Dim myHB As String = GetStringForMessage(New InternalHHHeartbeatMessage, 1)
    ' The field stays non-null so GetHeartbeatMessages can always wrap it.
    If myHB IsNot Nothing Then
      _v1Heartbeat = System.Text.Encoding.UTF8.GetBytes(myHB)
    Else
      _v1Heartbeat = New Byte() {}
    End If

    myHB = GetStringForMessage(New InternalHHHeartbeatMessage, 2)
    If myHB IsNot Nothing Then
      _v2Heartbeat = System.Text.Encoding.UTF8.GetBytes(myHB)
    Else
      _v2Heartbeat = New Byte() {}
    End If

    ' ---------------------------------------
    ' We need to store the function to get a message
    ' as it is not possible to access from the server instanciating me
    ' well really we could, however it would be ugly and complex
    ' this should be more elegant and simpler
    ' ---------------------------------------
    myGetAllMessages = aGetAllMessages

    ' -------------------------------
    ' Create my socket server
    ' -------------------------------
    mySocketServer = New ServerSocket(aPortNumber, New HeartbeatConfiguration(3000, AddressOf GetHeartbeatMessages), False, Nothing, 1000000, 100, 100)
    IsStarted = mySocketServer.StartServer()

    If IsStarted Then
      _logger.DebugExt("{33BC4ACB-34E6-4CCC-81F9-57B0C5E572B4}", $"CommunicationServer listening on port {aPortNumber}")
    Else
      _logger.DebugExt("{A3F2B1C0-5D4E-3F2A-1B0C-9D8E7F6A5B4C}", $"CommunicationServer failed to start on port {aPortNumber}")
      ' On failure the event handlers are never attached, so callers must check IsStarted.
      Exit Sub
    End If

    AddHandler mySocketServer.ClientConnected, AddressOf HandleClientConnected
    AddHandler mySocketServer.MessageReceived, AddressOf HandleMessageReceived
    AddHandler mySocketServer.ClientDisconnected, AddressOf HandleClientDisconnected

  End Sub

  Private Sub HandleClientConnected(ByVal sender As Object, ByVal e As ClientConnectedEventArgs)
    ' If a ClientId is already present, the existing entry is kept.
    myListOfClients.TryAdd(e.ClientId, New CommunicationServerClient(mySocketServer, e.ClientId, Me, myGetAllMessages))
    _logger.DebugExt("{2B0D1D46-F23D-4B09-B04C-38159F826E04}", $"Client connected: {e.ClientId} (total: {myListOfClients.Count})")
  End Sub

  Private Sub HandleClientDisconnected(ByVal sender As Object, ByVal e As ClientDisconnectedEventArgs)
    Dim myServerClient As CommunicationServerClient = Nothing
    ' Close runs only when an entry was actually removed, so a repeated disconnect for the same ID
    ' does nothing.
    If myListOfClients.TryRemove(e.ClientId, myServerClient) Then
      myServerClient.Close()
      _logger.DebugExt("{E8E5EA1B-43C1-4BBE-9F0F-300925DB1FB5}", $"Client disconnected: {e.ClientId} (total: {myListOfClients.Count})")
    End If
  End Sub

  Private Sub HandleMessageReceived(ByVal sender As Object, ByVal e As MessageReceivedEventArgs)
    Dim myServerClient As CommunicationServerClient = Nothing
    ' Data from a client that is not in the list is discarded.
    If myListOfClients.TryGetValue(e.ClientId, myServerClient) Then
      Dim myMessage = System.Text.Encoding.UTF8.GetString(e.Message.ToArray())
      myServerClient.AddIncomingMessage(myMessage)
    End If

  End Sub

  Private myGetAllMessages As Func(Of Integer, IEnumerable(Of String))
  Private mySocketServer As ServerSocket
  Private myListOfClients As New Concurrent.ConcurrentDictionary(Of Guid, CommunicationServerClient)
  ''' <summary>
  ''' Period -1 makes this a one-shot timer that is re-armed on each tick, so ticks never overlap.
  ''' It starts counting at construction, even if the server fails to start.
  ''' </summary>
  Private myMetricTimer As New System.Threading.Timer(AddressOf HandleMetricTimerTick, Nothing, 60000, -1)

  ''' <summary>
  ''' The same arrays are wrapped for every client on every heartbeat, so they must not be modified
  ''' after construction.
  ''' </summary>
  Private _v1Heartbeat As Byte()
  Private _v2Heartbeat As Byte()

  Private myCurrentEventMessage As EventMessage
  Private myCurrentSessionMessage As SessionInfoMessage
  Private myCurrentTrackMessage As AdvTrackInformationMessage
  Private myCurrentListOfCategoryMessages As New List(Of ClassInformationMessage)
  Private myCurrentListOfCarMessages As New List(Of CompetitorMessage)
  Private myCurrentListOfDriverMessages As New List(Of DriverMessage)

  Private Sub HandleMetricTimerTick(state As Object)
    _metrics.Metric("NumberOfBrivoVikClientsConnected", myListOfClients.Count, False)
    ' Re-arms for another single 60000 ms wait.
    myMetricTimer.Change(60000, -1)
  End Sub

  ''' <summary>
  ''' Unknown client IDs get Nothing, an empty buffer. Version 1 gets the V1 heartbeat, and every
  ''' other version, including 0 or above 2, gets the V2 bytes.
  ''' </summary>
  Private Function GetHeartbeatMessages(ByVal clientId As Guid) As ReadOnlyMemory(Of Byte)
    ' Get client and return appropriate HB message based off of version
    Dim myClient As CommunicationServerClient = Nothing
    If myListOfClients.TryGetValue(clientId, myClient) Then
      If myClient.ClientVersion = 1 Then
        Return New ReadOnlyMemory(Of Byte)(_v1Heartbeat)
      Else
        Return New ReadOnlyMemory(Of Byte)(_v2Heartbeat)
      End If
    End If

    Return Nothing
  End Function

  ''' <summary>
  ''' Every non-null result ends with the "&lt;EOM&gt;" delimiter. Nothing is returned for a null
  ''' message and for a BulkProcessingNotificationMessage below version 4, and callers must skip
  ''' Nothing.
  ''' </summary>
  Public Shared Function GetStringForMessage(aMessage As BaseTimingMessage, clientVersion As Integer) As String
    If aMessage Is Nothing Then Return Nothing

    ' The round trip produces a copy. The null-to-empty fixes below therefore land on the copy and
    ' never on the caller's message, which may be the cached myCurrentTrackMessage shared by every
    ' client. This path uses Newtonsoft with mySerializerSettings, not the legacy serializer.
    If clientVersion = 1 AndAlso TypeOf aMessage Is AdvTrackInformationMessage Then
      ' Hack! For V1, we want to send the adv trkinfo as a serialized message, but need to ensure that the
      ' sectors and other arrays are initialized properly. Do this via a deep clone
      aMessage = MessageSerialization.MessageSerializer.DeserializeMessage(MessageSerialization.MessageSerializer.SerializeMessage(aMessage))
      '... and now we can serialize to a string (with all its array elements initialized)
      Dim myMessage = DirectCast(aMessage, AdvTrackInformationMessage)
      ' Empty lists are used so the V1 payload carries empty arrays rather than nulls.
      If myMessage.OrderedListOfOnTrackSectors Is Nothing Then myMessage.OrderedListOfOnTrackSectors = New List(Of DataContainers.SectorInfo)
      If myMessage.OrderedListOfInPitSectors Is Nothing Then myMessage.OrderedListOfInPitSectors = New List(Of DataContainers.SectorInfo)
      If myMessage.OrderedListOfTopSpeedSectors Is Nothing Then myMessage.OrderedListOfTopSpeedSectors = New List(Of DataContainers.SectorInfo)
      If myMessage.OrderedListOfSpeedTraps Is Nothing Then myMessage.OrderedListOfSpeedTraps = New List(Of DataContainers.SpeedTrapInfo)
      If myMessage.ListOfNonTrackSectors Is Nothing Then myMessage.ListOfNonTrackSectors = New List(Of DataContainers.SectorInfo)
      If myMessage.OnTrackLoops Is Nothing Then myMessage.OnTrackLoops = New List(Of DataContainers.LoopInfo)
      Return JsonConvert.SerializeObject(aMessage, mySerializerSettings) & "<EOM>"
    End If

    ' For version 2 and below, each GPS point becomes its own CarGpsPointMessage with its own
    ' "<EOM>", so one returned string can hold several messages. An empty GpsPoints gives an empty
    ' string, not Nothing.
    If TypeOf aMessage Is BulkCarGpsPointMessage Then
      ' This hack allows us to concat multiple messages to a single string (and we still are unable to translate back the other way :-[)
      If clientVersion <= 2 Then
        Dim myMessage = DirectCast(aMessage, BulkCarGpsPointMessage)
        Dim myBuilder = New System.Text.StringBuilder
        For Each myEntry In myMessage.GpsPoints
          Dim myPoint = New CarGpsPointMessage(myMessage.ReceiveTime, myEntry.CarID, myEntry.Latitude, myEntry.Longitude, myEntry.Speed, True, myEntry.IsSafetyCar, myEntry.LinkToLap, myEntry.OtherData)
          ' GPSType is not a constructor argument, so it is copied separately.
          myPoint.GPSType = myEntry.GPSType
          myBuilder.Append(_legacyMessageSerializer.SerializeAndCompressMessage(myPoint) & "<EOM>")
        Next
        Return myBuilder.ToString
      Else
        ' -------------------------------------------------------------------------------------------
        ' Clients connecting via the new JSON/protobuf technique
        ' ALL messages (except legacy STP clients versions up to and including V5)
        ' will be sent using the new JSON/protobuf serialization
        ' -------------------------------------------------------------------------------------------
        Dim myMessage = CType(aMessage, BulkCarGpsPointMessage).Clone
        ' The database flag is set on the points of the Clone result, not on the points of the
        ' incoming message.
        For Each myGpsPoint In myMessage.GpsPoints
          ' So that everything is stored in the database
          myGpsPoint.StorePointInDatabase = True
        Next
        Return MessageSerialization.MessageSerializer.SerializeAndCompressMessage(myMessage) & "<EOM>"
      End If

    ElseIf TypeOf aMessage Is BulkProcessingNotificationMessage Then
      ' Only version 4 and above receive this message. Older clients get Nothing.
      If clientVersion >= 4 Then
        Return MessageSerialization.MessageSerializer.SerializeAndCompressMessage(aMessage) & "<EOM>"
      End If

      Return Nothing
    End If


    ' Any version of 2 or less, including 0 or negative, uses the legacy System.Text.Json
    ' serializer. Any version of 3 or more uses the modern serializer.
    If clientVersion <= 2 Then
      ' Force old JSON for version 1 and 2 clients (WPF STP)
      Return _legacyMessageSerializer.SerializeAndCompressMessage(aMessage) & "<EOM>"
    Else
      ' -------------------------------------------------------------------------------------------
      ' Clients connecting via the new JSON/protobuf technique
      ' ALL messages (except legacy STP clients versions up to and including V5)
      ' will be sent using the new JSON/protobuf serialization
      ' -------------------------------------------------------------------------------------------
      Return MessageSerialization.MessageSerializer.SerializeAndCompressMessage(aMessage) & "<EOM>"
    End If
  End Function

  ''' <summary>
  ''' Order: event, session, track, classes, cars, drivers, then a heartbeat. A cached item that is
  ''' still Nothing yields Nothing and is dropped by the final filter.
  ''' </summary>
  Public Function GetSimpleInitializationMessagesForClient(clientVersion As Integer) As IEnumerable(Of String)
    ' Changed to allow versioning of messages and conversion by BrivoVikClient

    Dim myNewMessageQueue As New List(Of String)

    myNewMessageQueue.Add(GetStringForMessage(myCurrentEventMessage, clientVersion))
    myNewMessageQueue.Add(GetStringForMessage(myCurrentSessionMessage, clientVersion))
    myNewMessageQueue.Add(GetStringForMessage(myCurrentTrackMessage, clientVersion))

    For Each myEntry In myCurrentListOfCategoryMessages
      myNewMessageQueue.Add(GetStringForMessage(myEntry, clientVersion))
    Next
    For Each myEntry In myCurrentListOfCarMessages
      myNewMessageQueue.Add(GetStringForMessage(myEntry, clientVersion))
    Next
    For Each myEntry In myCurrentListOfDriverMessages
      myNewMessageQueue.Add(GetStringForMessage(myEntry, clientVersion))
    Next

    ' Add dummy heartbeat (so the initialisation process is aborted)
    myNewMessageQueue.Add(GetStringForMessage(New HeartbeatMessage(Enums.eTrackStatus.FCY, -1, -1, -1, -1), clientVersion))

    Return myNewMessageQueue.Where(Function(x) x IsNot Nothing)

  End Function

  ''' <summary>
  ''' Updates the initialization cache, then broadcasts the message to initialized clients. Every
  ''' message except RawTextMessage is broadcast, whether or not it is cached.
  ''' </summary>
  Public Sub HandleBaseTimingMessage(aMessage As BaseTimingMessage)

    ' This method should only handle the repetitive static messages that should not be sent to the client on
    ' connecting as these messages will be retrieved externally and added to the client queue on connecting!

    If aMessage Is Nothing Then Exit Sub
    ' RawTextMessage is neither cached nor broadcast.
    If TypeOf aMessage Is RawTextMessage Then Exit Sub

    If TypeOf aMessage Is EventMessage Then
      ' The cached event is replaced only when EventName differs. A same-name event with other
      ' changes keeps the first one. A new event does not clear the session, track, class, car or
      ' driver caches.
      If myCurrentEventMessage Is Nothing Then
        ' No event stored yet
        myCurrentEventMessage = DirectCast(aMessage, EventMessage)
      ElseIf myCurrentEventMessage.EventName <> DirectCast(aMessage, EventMessage).EventName Then
        ' A new event, we now need to replace!
        myCurrentEventMessage = DirectCast(aMessage, EventMessage)
      End If
    ElseIf TypeOf aMessage Is SessionInfoMessage Then
      Dim myMessage = DirectCast(aMessage, SessionInfoMessage)
      ' A message with the same SessionID keeps the first cached one. Only a different SessionID
      ' replaces it and empties the track, class, car and driver caches.
      If myCurrentSessionMessage Is Nothing Then
        ' No session stored yet
        myCurrentSessionMessage = DirectCast(aMessage, SessionInfoMessage)
      ElseIf myCurrentSessionMessage.SessionID <> myMessage.SessionID Then
        ' A new session, we now need to replace!
        myCurrentSessionMessage = DirectCast(aMessage, SessionInfoMessage)

        ' Also clear all the other caches!
        myCurrentTrackMessage = Nothing
        myCurrentListOfCategoryMessages.Clear()
        myCurrentListOfCarMessages.Clear()
        myCurrentListOfDriverMessages.Clear()
      End If

    ElseIf TypeOf aMessage Is AdvTrackInformationMessage Then
      ' The track message is always replaced, regardless of content.
      myCurrentTrackMessage = DirectCast(aMessage, AdvTrackInformationMessage)
    ElseIf TypeOf aMessage Is ClassInformationMessage Then
      ' Identity is decided by the comparer. A match is replaced and moved to the end of the list,
      ' and the field receives a new list instance.
      If myCurrentListOfCategoryMessages.Contains(DirectCast(aMessage, ClassInformationMessage), New ClassInformationMessageComparer) = False Then
        myCurrentListOfCategoryMessages.Add(DirectCast(aMessage, ClassInformationMessage))
      Else
        ' Already in there, but may contain changes, we need to replace
        myCurrentListOfCategoryMessages = RemoveAllElementsThatEqual(myCurrentListOfCategoryMessages, New ClassInformationMessageComparer, DirectCast(aMessage, ClassInformationMessage))
      End If
    ElseIf TypeOf aMessage Is CompetitorMessage Then
      If myCurrentListOfCarMessages.Contains(DirectCast(aMessage, CompetitorMessage), New CompetitorMessageComparer) = False Then
        myCurrentListOfCarMessages.Add(DirectCast(aMessage, CompetitorMessage))
      Else
        ' Already in there, but may contain changes, we need to replace
        myCurrentListOfCarMessages = RemoveAllElementsThatEqual(myCurrentListOfCarMessages, New CompetitorMessageComparer, DirectCast(aMessage, CompetitorMessage))
      End If
    ElseIf TypeOf aMessage Is DriverMessage Then
      If myCurrentListOfDriverMessages.Contains(DirectCast(aMessage, DriverMessage), New DriverMessageComparer) = False Then
        myCurrentListOfDriverMessages.Add(DirectCast(aMessage, DriverMessage))
      Else
        ' Already in there, but may contain changes, we need to replace
        myCurrentListOfDriverMessages = RemoveAllElementsThatEqual(myCurrentListOfDriverMessages, New DriverMessageComparer, DirectCast(aMessage, DriverMessage))
      End If
    End If

    ' The broadcast uses four version bands: 1, 2, 3 and 4 to 100. Each band is serialized once
    ' and sent to all its clients. A client whose version falls outside 1 to 100, or whose
    ' BrivoVikInitializationMode is Nothing, receives no live messages.
    Dim listOfInitializedClients = GetAllInitializedClients(1, 1)
    If listOfInitializedClients.Any Then
      Dim myStringMessage As String = GetStringForMessage(aMessage, 1)
      If myStringMessage IsNot Nothing Then
        mySocketServer.SendData(New ReadOnlyMemoryOwner(Of Byte)(System.Text.Encoding.UTF8.GetBytes(myStringMessage)), listOfInitializedClients)
      End If
    End If

    ' Handle clients up to version 2 (12.0.xyz of UTC and BrivoVik)
    ' Later, clients with version > 2 will be sent the raw JSON
    listOfInitializedClients = GetAllInitializedClients(2, 2)
    If listOfInitializedClients.Any Then
      Dim myStringMessage As String = GetStringForMessage(aMessage, 2)
      If myStringMessage IsNot Nothing Then
        mySocketServer.SendData(New ReadOnlyMemoryOwner(Of Byte)(System.Text.Encoding.UTF8.GetBytes(myStringMessage)), listOfInitializedClients)
      End If
    End If

    ' Handle clients version 3 which will get messages in their preferred format, but compressed.
    ' At the moment this is JSON loaded into protobufAny
    listOfInitializedClients = GetAllInitializedClients(3, 3)
    If listOfInitializedClients.Any Then
      Dim myStringMessage As String = GetStringForMessage(aMessage, 3)
      If myStringMessage IsNot Nothing Then
        mySocketServer.SendData(New ReadOnlyMemoryOwner(Of Byte)(System.Text.Encoding.UTF8.GetBytes(myStringMessage)), listOfInitializedClients)
      End If
    End If

    ' Handle clients version milestone 4 that will process messages asynchronously.
    ' This requires sending CarGpsPoint messages in smaller blocks (instead of a single batch). This is so that several
    ' tasks processing the same batch of messages is avoided ("BulkCarGpsPointMessage")
    listOfInitializedClients = GetAllInitializedClients(4, 100)
    If listOfInitializedClients.Any Then
      Dim myStringMessage As String = GetStringForMessage(aMessage, 4)
      If myStringMessage IsNot Nothing Then
        mySocketServer.SendData(New ReadOnlyMemoryOwner(Of Byte)(System.Text.Encoding.UTF8.GetBytes(myStringMessage)), listOfInitializedClients)
      End If
    End If

  End Sub

  ''' <summary>
  ''' Both bounds are inclusive.
  ''' </summary>
  Private Function GetAllInitializedClients(minClientVersion As Integer, maxClientVersion As Integer) As List(Of Guid)
    Return (From myEntry In myListOfClients Where myEntry.Value.BrivoVikInitializationMode IsNot Nothing AndAlso myEntry.Value.ClientVersion >= minClientVersion AndAlso myEntry.Value.ClientVersion <= maxClientVersion Select myEntry.Key).ToList

  End Function

  ''' <summary>
  ''' Returns a new list holding every element not equal to anElem, followed by anElem itself.
  ''' Example: [A, B, C] with B2 equal to B gives [A, C, B2]. An empty input gives [anElem]. The
  ''' input is not modified.
  ''' </summary>
  Public Shared Function RemoveAllElementsThatEqual(Of T)(aList As IEnumerable(Of T), aComparaer As IEqualityComparer(Of T), anElem As T) As List(Of T)

    Dim myNewList As New List(Of T)
    For Each myEntry In aList
      If aComparaer.Equals(myEntry, anElem) = False Then
        myNewList.Add(myEntry)
      End If
    Next
    myNewList.Add(anElem)
    Return myNewList

  End Function

  ''' <summary>
  ''' Polymorphic type information uses the discriminator property "t" on BaseTimingMessage. Empty
  ''' collections and null properties are omitted from the legacy payload.
  ''' </summary>
  Private Shared Function CreateLegacyMessageSerializer() As IMessageSerializer(Of BaseTimingMessage)
    Dim myPolymorphicDictionary As New Dictionary(Of Type, List(Of DerivedTypeInfo)) From
    {
      {
        GetType(BaseTimingMessage), New List(Of DerivedTypeInfo)
      }
    }
    Dim myTypeInfoResolver As New HHJsonTypeInfoResolver("t", myPolymorphicDictionary)
    ' Modifiers run in the order they are added.
    myTypeInfoResolver.Modifiers.Add(AddressOf JsonTypeInfoResolverModifiers.IgnoreEmptyCollections)

    ' Legacy clients depend on exact property names from older Newtonsoft-based payloads.
    ' Keep all legacy overrides centralized in a single modifier.
    myTypeInfoResolver.Modifiers.Add(AddressOf ForceLegacyPropertyNames)

    ' Null properties are left out of the legacy payload.
    Dim myOptions As New System.Text.Json.JsonSerializerOptions
    myOptions.DefaultIgnoreCondition = System.Text.Json.Serialization.JsonIgnoreCondition.WhenWritingNull
    myOptions.TypeInfoResolver = myTypeInfoResolver

    Dim mySerializerOptions = New MessageSerializerOptions(Of BaseTimingMessage)(myOptions)
    MessageSerialization.RegisterAllMessages(mySerializerOptions)
    LegacyPropertyNameCustomSerializer.RegisterForAll(mySerializerOptions)

    Return New SystemTextJsonMessageSerializer(Of BaseTimingMessage)(mySerializerOptions)
  End Function

  ''' <summary>
  ''' Ensures legacy serializers keep using old Newtonsoft property names after message migrations.
  ''' </summary>
  Private Shared Sub ForceLegacyPropertyNames(typeInfo As System.Text.Json.Serialization.Metadata.JsonTypeInfo)
    ' Only object contracts are touched, and only properties carrying JsonPropertyNameAttribute.
    ' No naming policy is set on the options, so properties without the attribute already
    ' serialize under their CLR name. Example: a CarID property with a JsonPropertyName attribute
    ' is written as "CarID" when "AttackModeMessage.CarID" is in the set.
    If typeInfo.Kind = System.Text.Json.Serialization.Metadata.JsonTypeInfoKind.Object Then
      For Each myProperty In typeInfo.Properties
        Dim myMemberInfo = TryCast(myProperty.AttributeProvider, System.Reflection.MemberInfo)
        If myMemberInfo IsNot Nothing AndAlso myMemberInfo.GetCustomAttribute(Of System.Text.Json.Serialization.JsonPropertyNameAttribute) IsNot Nothing Then
          ' The lookup key is the bare type name plus the CLR member name, matched with
          ' StringComparer.Ordinal, so casing must match exactly:
          ' "ChampionshipPointsMessage.CarId" and "TopSpeedResultsUpdateMessage.CarID" are
          ' different spellings. Types with the same short name in different namespaces share one
          ' entry.
          Dim myOverrideKey = $"{typeInfo.Type.Name}.{myMemberInfo.Name}"
          If LegacyPropertyNameOverrides.Contains(myOverrideKey) Then
            myProperty.Name = myMemberInfo.Name
          End If
        End If
      Next
    End If
  End Sub

End Class
