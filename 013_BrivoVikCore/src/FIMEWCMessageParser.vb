' Polls a timing web API once a second and turns its data into timing messages: the session list,
' the competitors, the race status and any new loop passings for the selected session. Each poll
' raises one event that carries the parsed messages, with the raw response strings in front,
' tagged FIRST and LAST for archiving. Initialize must supply the HTTP callback before Start arms
' a one-shot timer, and each tick re-arms it until Stop sets the stopping flag. The session,
' competitor and config handlers fill per-session state that the passing handler reads, such as
' driver names, speed-trap loop maps, cars seen and cars finished, and a change of session id
' clears it. For replay, ProcessDatabaseStream feeds the archived strings back through the same
' handlers, chosen by JSON prefix.
Imports System.Diagnostics.CodeAnalysis

Imports BeldeVel.Core.NETStandard.Logging

Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.FIMEWC
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums

Imports GalveZa.Core.Definitions.Communication.Messages

Imports Newtonsoft.Json

<TSMessageParserAttribute("{A4C7E2B1-9F3D-4E85-B012-7D6A3F8C5E91}", "FIM EWC Timing API", "1.0.0")>
Public Class FIMEWCMessageParser
    Implements IDatabaseReplayTSMessageParser, IHttpEndPointMessageParser

    ''' <summary>
    ''' Whether the parser is stopping or has stopped
    ''' </summary>
    ''' <remarks></remarks>
    Private _isStopping As Boolean = False

    ''' <summary>
    ''' Raised once per successful poll with the whole batch: raw strings first, then
    ''' session/config/competitor messages, then the time-sorted race info and passing messages.
    ''' </summary>
    Public Event SendTimingMessagesEvent As EventHandler(Of SendTimingMessagesEventArgs) Implements IHttpEndPointMessageParser.SendTimingMessagesEvent
    Private Shared ReadOnly logger As ExtendedLogger = DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)
    Private Event ErrorReceivedFromHttpEndPoint As ErrorReceivedFromHttpEndPointServerHandler Implements IHttpEndPointMessageParser.ErrorReceivedFromHttpEndPointServer

    ''' <summary>
    ''' Id of the session currently tracked; 0 until the first poll selects one, so the first poll
    ''' always counts as a session change.
    ''' </summary>
    Private _currentSessionId As Integer = 0
    ''' <summary>
    ''' Counts completed polls; competitors are refetched when it reaches 60, and it is then set
    ''' back to 0, so a refresh happens every 61 polls after the first. A poll that returns early on
    ''' an HTTP failure does not advance it.
    ''' </summary>
    Private _timerCounter As Integer = 0
    ''' <summary>
    ''' Paging cursor for RetrievePassings: the data_id of the last passing handled, sent as
    ''' lastLoadedDataId so each request only returns newer passings.
    ''' </summary>
    Private _lastPassingId As Integer = 0
    ''' <summary>
    ''' Session time in seconds at which the checkered flag was first seen; -1 means not yet seen,
    ''' and only the first checkered race info sets it.
    ''' </summary>
    Private _checkeredFlagElapsedTime As Double = -1.0
    Private _timer As Threading.Timer

    ''' <summary>
    ''' Start/finish crossings at or before 30 seconds of session time are ignored, along with the
    ''' all-zero crossing the feed can send near the start.
    ''' </summary>
    Private Const StartFinishThreshold As Double = 30.0

    ''' <summary>
    ''' Delay in milliseconds between the end of one poll and the start of the next; the timer is
    ''' one-shot, so polls never overlap.
    ''' </summary>
    Const _timerInterval As Integer = 1000

    Private _httpRequestCallback As Func(Of BaseHttpRequest, BaseHttpResponse)
    Private _trackStatus As eTrackStatus
    Private _apiKey As String
    Private _championshipId As String
    Private _seasonId As String
    Private _eventId As String
    Private _userDefinedSessionId As String
    ''' <summary>
    ''' Pit lane loop names taken from the session config's pitLane start and end loops; blank until
    ''' a config with a pitLane is handled.
    ''' </summary>
    Private _pitInTimeLine As String = ""
    Private _pitOutTimeLine As String = ""

    ''' <summary>
    ''' Car number to the 1-based index of its current driver, as reported by competitors or
    ''' passings; a change triggers a DriverUpdateMessage.
    ''' </summary>
    Private ReadOnly CarCurrentDriver As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Car number to its named drivers, each with its 0-based position in the competitor's
    ''' driver_names list.
    ''' </summary>
    Private ReadOnly CarDriverNames As New Dictionary(Of String, List(Of DriverNameIndex))
    ''' <summary>
    ''' Speed-trap end loop id to the trap's name; a passing on one of these loops produces a speed
    ''' reading.
    ''' </summary>
    Private _speedTrapEndLoop As New Dictionary(Of String, String)
    ''' <summary>
    ''' Speed-trap end loop id to the 1-based position of that trap in the config's inters list,
    ''' which picks the inter_N field holding its speed.
    ''' </summary>
    Private _speedTrapIndex As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' Cars that already have at least one passing; a car's first non-pit sector passing also gets
    ''' a synthetic start/finish crossing at time 0.
    ''' </summary>
    Private ReadOnly CarsWithLaps As New List(Of String)
    ''' <summary>
    ''' Second feed source: initialized from the connection options, reset on a session change, and
    ''' queried for extra speed traps and sectors and for the messages that go with each loop
    ''' crossing.
    ''' </summary>
    Protected myFeedManager As New BaseDoubleFeedManager()

    ''' <summary>
    ''' Cars that crossed start/finish after the race was judged finished; any later passings for
    ''' them are skipped.
    ''' </summary>
    Private _listOfCarsThatCrossedTheChequeredFlag As New List(Of String)
    Private _isRaceFinished As Boolean
    ''' <summary>
    ''' Highest passing data_id already placed in the raw archive; -1 lets the first non-empty
    ''' passing page be stored.
    ''' </summary>
    Private _lastArchivedPassingId As Integer = -1

    ''' <summary>
    ''' Copies the API key and the championship, season, event and session identifiers from the
    ''' connection options. A missing key leaves its field Nothing, which shows up as an empty
    ''' segment in the request paths. Any exception is logged and not rethrown, so the parser is
    ''' still built.
    ''' </summary>
    Public Sub New(ByVal aConnectionOptions As CommunicationInterfaceOptions)
        Try
#Disable Warning BC42016
            If aConnectionOptions IsNot Nothing AndAlso aConnectionOptions.AdditionalConnectionInformation IsNot Nothing Then
#Enable Warning BC42016

                If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("ApiKey") Then
                    _apiKey = aConnectionOptions.AdditionalConnectionInformation("ApiKey")
                End If

                If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("ChampionshipId") Then
                    _championshipId = aConnectionOptions.AdditionalConnectionInformation("ChampionshipId")
                End If

                If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("SeasonId") Then
                    _seasonId = aConnectionOptions.AdditionalConnectionInformation("SeasonId")
                End If

                If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("EventId") Then
                    _eventId = aConnectionOptions.AdditionalConnectionInformation("EventId")
                End If

                If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("SessionId") Then
                    _userDefinedSessionId = aConnectionOptions.AdditionalConnectionInformation("SessionId")
                End If

                ' The feed manager is only initialized when options with extra information are
                ' supplied.
                myFeedManager.Initialize(aConnectionOptions, 1)
            End If

        Catch ex As Exception
            logger.[Error](ex, "{B2D4F6A8-3C1E-4D79-A503-8E2B6F9C1D47}", "Error processing the CommunicationInterfaceOptions")
        End Try
    End Sub

    ''' <summary>
    ''' One poll. It lists the sessions and selects one, resets state and emits session/config
    ''' messages if the id changed, and refreshes competitors on a change or every 61st poll. It
    ''' then fetches race info and pages through new passings, sorts the timed messages, prepends
    ''' the tagged raw strings and sends the batch. Any HTTP failure abandons the poll without
    ''' sending, and the Finally block re-arms the timer in every case.
    ''' </summary>
    Private Sub HandleTimerCallback(ByVal state As Object)
        ' After Stop, the callback does nothing and does not re-arm the timer, so polling ends at
        ' the next tick.
        If Not _isStopping Then
            Try
                Dim rawDataList As New List(Of RawTextMessage)
                Dim messageList As New List(Of BaseTimingMessage)

                Dim currentTime As DateTime = DateTime.Now
                Dim sessionResponse As BaseHttpResponse = _httpRequestCallback.Invoke(New HttpGetRequestInfo($"/api/v1/DataFeed/ListSessions/{_championshipId}/{_seasonId}/{_eventId}", GetType(FimEwcSessionData()), GetType(ErrorObject), _apiKey))

                If Not TypeOf sessionResponse Is HttpSuccessResponse Then
                    logger.[Error]("{C3E5A7B9-4D2F-4E80-B614-9F3C7A0D2E58}", "Http Failure in ListSessions")
                    ResetTimer()
                    Return
                End If

                Dim sessionDataList As FimEwcSessionData() = CType(sessionResponse.ResponseObject, FimEwcSessionData())

                If sessionDataList Is Nothing OrElse sessionDataList.Length = 0 Then
                    logger.[Error]("{D4F6B8CA-5E3A-4F91-C725-0A4D8B1E3F69}", "No sessions returned from ListSessions")
                    ResetTimer()
                    Return
                End If

                ' Select session
                Dim selectedSession As FimEwcSessionData = Nothing

                ' Blank or "auto" follows the most recently updated session. A numeric id picks
                ' that session. A non-numeric or unknown id falls back to the first session in the
                ' list.
                If String.IsNullOrEmpty(_userDefinedSessionId) OrElse String.Equals(_userDefinedSessionId, "auto", StringComparison.OrdinalIgnoreCase) Then
                    ' Auto-select: pick the session with the highest last_update
                    selectedSession = sessionDataList.OrderByDescending(Function(s) s.last_update).FirstOrDefault()
                Else
                    Dim requestedId As Integer
                    If Integer.TryParse(_userDefinedSessionId, requestedId) Then
                        selectedSession = sessionDataList.FirstOrDefault(Function(s) s.session_id = requestedId)
                    End If

                    If selectedSession Is Nothing Then
                        selectedSession = sessionDataList(0)
                    End If
                End If

                Dim sessionId As Integer = selectedSession.session_id
                Dim sessionChanged As Boolean = False

                ' On a new session id every per-session cache is cleared, including the passing
                ' cursor, before the new session's messages are built, so data from the previous
                ' session cannot leak into it.
                If _currentSessionId <> sessionId Then
                    ' New session
                    _currentSessionId = sessionId

                    ' Reset session state
                    _lastPassingId = 0
                    _lastArchivedPassingId = -1
                    _checkeredFlagElapsedTime = -1
                    _isRaceFinished = False
                    _pitInTimeLine = ""
                    _pitOutTimeLine = ""
                    CarCurrentDriver.Clear()
                    CarDriverNames.Clear()
                    CarsWithLaps.Clear()
                    _listOfCarsThatCrossedTheChequeredFlag.Clear()
                    _speedTrapEndLoop.Clear()
                    _speedTrapIndex.Clear()
                    myFeedManager.Reset()
                    sessionChanged = True

                    ' Process session message
                    messageList.AddRange(HandleSessionMessage(selectedSession, currentTime))
                    ' The whole session list response is archived, not just the selected entry;
                    ' replay selects again from it with the same rules.
                    rawDataList.Add(New RawTextMessage(sessionResponse.ResponseString))
                    If selectedSession.cfg IsNot Nothing Then
                        Dim sessionConfig As SessionConfigResponse = New SessionConfigResponse With {
                            .cfg = selectedSession.cfg
                        }
                        messageList.AddRange(HandleConfigMessage(sessionConfig))
                    Else
                        logger.InfoExt("{E5A7C9DB-6F4B-4FA2-D836-1B5E9C2F4A7B}", "Session configuration (cfg) is null for session {0}", sessionId)
                        ' An empty config still produces a track message, with no sectors, the
                        ' default "Speed1" trap and length 0.
                        messageList.AddRange(HandleConfigMessage(New SessionConfigResponse()))
                    End If
                End If

                If sessionChanged OrElse _timerCounter = 60 Then
                    ' Get list of competitors
                    Dim competitorResponse As BaseHttpResponse = _httpRequestCallback.Invoke(New HttpGetRequestInfo($"/api/v1/DataFeed/ListCompetitors/{_championshipId}/{_seasonId}/{_eventId}/{_currentSessionId}", GetType(RankingObject()), GetType(ErrorObject), _apiKey))

                    If TypeOf competitorResponse Is HttpSuccessResponse Then
                        ' An empty competitor list is parsed but not archived.
                        If competitorResponse.ResponseString <> "[]" Then
                            rawDataList.Add(New RawTextMessage(competitorResponse.ResponseString))
                        End If
                        messageList.AddRange(HandleRankingMessage(competitorResponse.ResponseObject))
                    Else
                        logger.[Error]("{F6B8DAEC-7A5C-4AB3-E947-2C6FAD3A5B8C}", "Http Failure in ListCompetitors")
                        ResetTimer()
                        Return
                    End If

                End If

                ' Get Race Infos infos
                Dim RaceInfosChangeTempCollection As New List(Of BaseTimingMessage)
                ' Race info and passing messages go into a separate list so they can be sorted
                ' together by session time, while the session, config and competitor messages keep
                ' their order ahead of them.
                Dim raceInfoResponse As BaseHttpResponse = _httpRequestCallback.Invoke(New HttpPostRequestInfo(New FimEwcRequestObject() With {
                    .championship = _championshipId,
                    .[event] = _eventId,
                    .season = _seasonId,
                    .session_id = _currentSessionId
                }, "/api/v1/DataFeed/RetrieveRaceInfos", GetType(RaceInfoObject), GetType(ErrorObject)))
                If TypeOf raceInfoResponse Is HttpSuccessResponse Then
                    If raceInfoResponse.ResponseString IsNot Nothing AndAlso raceInfoResponse.ResponseString <> "" Then
                        rawDataList.Add(New RawTextMessage(raceInfoResponse.ResponseString))
                    End If
                    Dim eventObject As RaceInfoObject = CType(raceInfoResponse.ResponseObject, RaceInfoObject)
                    RaceInfosChangeTempCollection.AddRange(HandleRaceInfoMessage(eventObject))
                Else
                    logger.[Error]("{A7C9EBFD-8B6D-4BC4-FA58-3D7ABE4C6CA3}", "Http Failure in RetrieveRaceInfos")
                    ResetTimer()
                    Return
                End If

                ' Get passings
                Dim loopPassings As Boolean = True
                ' Fetches pages until one comes back with fewer than 1024 passings;
                ' HandlePassingMessage sets the flag and advances _lastPassingId to the last
                ' data_id of each page.
                While loopPassings
#Disable Warning BC42016
                    Dim passingResponse As BaseHttpResponse = _httpRequestCallback.Invoke(New HttpPostRequestInfo(New FimEwcDataRequestObject() With {
                        .championship = _championshipId,
                        .[event] = _eventId,
                        .season = _seasonId,
                        .session_id = _currentSessionId,
                        .lastLoadedDataId = _lastPassingId
                    }, "/api/v1/DataFeed/RetrievePassings", GetType(PassingObject2()), GetType(ErrorObject)))
#Enable Warning BC42016

                    If TypeOf passingResponse Is HttpSuccessResponse Then
                        If passingResponse.ResponseString <> "[]" Then
                            ' The page's last data_id is taken as its highest. A page is archived
                            ' only if that id exceeds the highest already archived, so a page
                            ' whose passings were all stored earlier is not stored again.
                            Dim max As Integer = CType(passingResponse.ResponseObject, PassingObject2()).Last().data_id
                            If max > _lastArchivedPassingId Then
                                rawDataList.Add(New RawTextMessage(passingResponse.ResponseString))
                                _lastArchivedPassingId = max
                            End If
                        End If
                        RaceInfosChangeTempCollection.AddRange(HandlePassingMessage(passingResponse.ResponseObject, loopPassings, _lastPassingId))
                    Else
                        logger.[Error]("{B8DAFC0E-9C7E-4CD5-AB69-4E8BCF5D7DB4}", "Http Failure in RetrievePassings")
                        ResetTimer()
                        Return
                    End If
                End While

                ' Messages without a session time sort as 0 and so come first; OrderBy is stable,
                ' so messages with equal times keep their arrival order.
                RaceInfosChangeTempCollection = RaceInfosChangeTempCollection.OrderBy(Function(x) SessionTimeFromMessage(x)).ToList()
                messageList.AddRange(RaceInfosChangeTempCollection.ToList())

                ' Check if we want to keep the race information
                If rawDataList.Count > 0 Then
                    ' With three raw strings the tags are FIRST, none, LAST. With one string, the
                    ' second assignment replaces the FIRST tag, so it carries only LAST.
                    rawDataList(0) = New RawTextMessage(rawDataList(0).MessageTime, rawDataList(0).MessageString, "FIRST")
                    rawDataList(rawDataList.Count - 1) = New RawTextMessage(rawDataList(rawDataList.Count - 1).MessageTime, rawDataList(rawDataList.Count - 1).MessageString, "LAST")
                    ' Replay clears its lists after each LAST, so a batch without FIRST still starts empty.
                    ' Raw strings go ahead of the parsed messages in the same send.
                    messageList.InsertRange(0, rawDataList)
                End If

                SendMessages(messageList)

                ' Only reached when every request in the poll succeeded.
                If _timerCounter = 60 Then
                    _timerCounter = 0
                Else
                    _timerCounter += 1
                End If
            Catch ex As Exception
                logger.[Error](ex, "{C9EBAD1F-0D8F-4DE6-BC7A-5F9CD0E6E8C5}", "Error getting data from FIM EWC end point")
            Finally
                ResetTimer()
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Arms the timer to fire once after _timerInterval; -1 as the period disables repeats.
    ''' </summary>
    Private Sub ResetTimer()
        _timer.Change(_timerInterval, -1)
    End Sub

    Private Sub SendMessages(ByVal messages As IEnumerable(Of BaseTimingMessage))
        RaiseEvent SendTimingMessagesEvent(Me, New SendTimingMessagesEventArgs(messages.ToArray()))
    End Sub

    ''' <summary>
    ''' Returns the index of the first BasicTimeCrossingMessage or AdvSectorTimeLineCrossing in the
    ''' list, or the list's count if there is none. For example, [Event, Session, Track, Heartbeat,
    ''' AdvSectorTimeLineCrossing] gives 4.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(ByVal aRawMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        ' Loop through until we get to a message where we need to update all the live data (i.e. the first leader transponder crossing) and just send that message
        Dim x As Integer = 0
        While Not x >= aRawMessageList.Count AndAlso
              Not TypeOf (aRawMessageList(x)) Is BasicTimeCrossingMessage AndAlso
              Not TypeOf (aRawMessageList(x)) Is AdvSectorTimeLineCrossing
            x += 1
        End While
        Return x
    End Function

    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.GetInitializationMessages
        Return Nothing
    End Function

    ''' <summary>
    ''' Replay buffers shared across calls: finalDBMessages collects untimed session, config and
    ''' competitor messages in arrival order, and timedDBMessages collects race info and passing
    ''' messages for sorting at LAST.
    ''' </summary>
    Dim finalDBMessages As List(Of BaseTimingMessage)
    Dim timedDBMessages As List(Of BaseTimingMessage)
    ''' <summary>
    ''' Replays archived raw strings. FIRST starts new lists. Every string is parsed into them,
    ''' and only LAST returns a result: untimed messages first, then the timed ones sorted by
    ''' session time, with the last raw string inserted at the front, and the lists are then
    ''' emptied. Every other call returns Nothing.
    ''' </summary>
    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream

        If socketID = "FIRST" Then
            ' This is the first race finished in the database - Setup the final list to send in
            finalDBMessages = New List(Of BaseTimingMessage)
            timedDBMessages = New List(Of BaseTimingMessage)
        End If

        ' Every string is parsed, including the FIRST and LAST ones, before the LAST check decides
        ' whether to return.
        ProcessMessage(streamData.Trim())

        ' Process this stream
        If socketID = "LAST" Then
            ' This is the last race finished in the database - Send the complete list of messages back
            timedDBMessages = timedDBMessages.OrderBy(Function(x) SessionTimeFromMessage(x)).ToList
            finalDBMessages.AddRange(timedDBMessages.ToList())
            ' The untrimmed LAST string is placed ahead of the parsed messages.
            finalDBMessages.Insert(0, New RawTextMessage(streamData))
            Dim result As BaseTimingMessage() = finalDBMessages.ToArray
            finalDBMessages = New List(Of BaseTimingMessage)
            timedDBMessages = New List(Of BaseTimingMessage)
            Return result
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The sort key for timed messages, in seconds; the interface is checked first, then two
    ''' concrete types, and anything else returns 0.
    ''' </summary>
    Private Function SessionTimeFromMessage(s As BaseTimingMessage) As Double
        If TypeOf s Is ISessionTimeMessage Then
            Return CType(s, ISessionTimeMessage).SessionTime
        Else If TypeOf s Is LaptimeResultsUpdateMessage Then
            Return CType(s, LaptimeResultsUpdateMessage).SessionTime
        Else If TypeOf s Is SpeedTrapCrossingMessage Then
            Return CType(s, SpeedTrapCrossingMessage).SessionTime
        End If
        Return 0

    End Function

    ''' <summary>
    ''' Picks a handler from the JSON shape. Session arrays start with session_id and competitor
    ''' arrays with competitor_id. Passing arrays start with data_id and contain loop_id, and the
    ''' single race info object starts with data_id and contains race_flag. Strings matching none of
    ''' these are ignored.
    ''' </summary>
    Private Sub ProcessMessage(aMessage As String)
        ' Replay passes throwaway paging values, so the live cursor _lastPassingId and the
        ' page-size flag are left untouched.
        Dim lastPassingId As Integer = Nothing
        Dim loopPassings As Boolean = False
        Dim currentTime As DateTime = DateTime.Now

        If aMessage.StartsWith("[{""session_id""") Then
            ' Session Array
            Dim sessionDataList As FimEwcSessionData() =
                JsonConvert.DeserializeObject(Of FimEwcSessionData())(aMessage)
            If sessionDataList IsNot Nothing AndAlso sessionDataList.Length > 0 Then
                ' Replay selects the session from the stored list the same way as the live run.
                Dim replaySession As FimEwcSessionData = SelectReplaySession(sessionDataList)
                ' Session and config messages go to the untimed list, so they stay ahead of all
                ' timed messages in the replay result.
                finalDBMessages.AddRange(HandleSessionMessage(replaySession, currentTime))
                If replaySession.cfg IsNot Nothing Then
                    Dim sessionConfig As SessionConfigResponse = New SessionConfigResponse With {
                        .cfg = replaySession.cfg
                    }
                    finalDBMessages.AddRange(HandleConfigMessage(sessionConfig))
                Else
                    finalDBMessages.AddRange(HandleConfigMessage(New SessionConfigResponse()))
                End If
            End If
        ElseIf aMessage.StartsWith("[{""competitor_id""") Then
            ' Competitor Array
            Dim rankingObjects As FIMEWC.RankingObject() =
                JsonConvert.DeserializeObject(Of FIMEWC.RankingObject())(aMessage)
            finalDBMessages.AddRange(HandleRankingMessage(rankingObjects))
        ElseIf aMessage.StartsWith("[{""data_id""") AndAlso aMessage.Contains("""loop_id""") Then
            ' Passing Array
            Dim passingObjects As PassingObject2() =
                JsonConvert.DeserializeObject(Of PassingObject2())(aMessage)
            timedDBMessages.AddRange(HandlePassingMessage(passingObjects, loopPassings, lastPassingId))
        ElseIf aMessage.StartsWith("{""data_id""") AndAlso aMessage.Contains("""race_flag""") Then
            ' race info object
            Dim raceInfoObject As FIMEWC.RaceInfoObject = JsonConvert.DeserializeObject(Of FIMEWC.RaceInfoObject)(aMessage)
            timedDBMessages.AddRange(HandleRaceInfoMessage(raceInfoObject))
        End If
    End Sub

    ''' <summary>
    ''' Same rules as the live poll: blank or "auto" takes the highest last_update, a matching
    ''' numeric id takes that session, and anything else takes the first entry.
    ''' </summary>
    Private Function SelectReplaySession(sessionDataList As FimEwcSessionData()) As FimEwcSessionData
        If String.IsNullOrEmpty(_userDefinedSessionId) OrElse String.Equals(_userDefinedSessionId, "auto", StringComparison.OrdinalIgnoreCase) Then
            Return sessionDataList.OrderByDescending(Function(s) s.last_update).FirstOrDefault()
        End If
        Dim selected As FimEwcSessionData = Nothing
        Dim requestedId As Integer
        If Integer.TryParse(_userDefinedSessionId, requestedId) Then
            selected = sessionDataList.FirstOrDefault(Function(s) s.session_id = requestedId)
        End If
        Return If(selected, sessionDataList(0))
    End Function

    ''' <summary>
    ''' race_type 0 maps to a race session, 1 to practice, and any other value to OTHER_SESSION. It
    ''' returns an event message named from folder_name, followed by the session info message.
    ''' </summary>
    Private Function HandleSessionMessage(aSessionData As FimEwcSessionData, aMessageReceiveTime As DateTime) As List(Of BaseTimingMessage)
        Dim sessionType As eSessionType = eSessionType.OTHER_SESSION

        Select Case aSessionData.race_type
            Case 0
                sessionType = eSessionType.RACE_SESSION
            Case 1
                sessionType = eSessionType.PRACTICE_SESSION
        End Select

        Dim eventMsg As New EventMessage(aSessionData.folder_name, aMessageReceiveTime)
        Dim sessionMsg As New SessionInfoMessage(aSessionData.session_id, aSessionData.race_name, sessionType, Me, aMessageReceiveTime)

        Return New List(Of BaseTimingMessage) From {eventMsg, sessionMsg}
    End Function

    ''' <summary>
    ''' Stores the pit lane loops when the config has them, then always returns exactly one track
    ''' message.
    ''' </summary>
    Private Function HandleConfigMessage(aSessionConfig As SessionConfigResponse) As List(Of BaseTimingMessage)

        If aSessionConfig.cfg IsNot Nothing AndAlso aSessionConfig.cfg.pitLane IsNot Nothing Then
            _pitInTimeLine = aSessionConfig.cfg.pitLane.startLoop
            _pitOutTimeLine = aSessionConfig.cfg.pitLane.endLoop
        End If
        Dim trackMsg As AdvTrackInformationMessage = BuildTrackMessage(aSessionConfig.cfg)
        Return New List(Of BaseTimingMessage) From {trackMsg}

    End Function

    ''' <summary>
    ''' Builds the track layout from the config's inters. Type 0 entries become timing sectors. Type
    ''' 1 entries become speed traps and also fill the loop-to-name and loop-to-inter-index maps
    ''' that HandlePassingMessage uses. Entries of other types, or without a name, are skipped.
    ''' </summary>
    Private Function BuildTrackMessage(sessionConfig As SessionConfig) As AdvTrackInformationMessage
        'Track Information Message
        Dim sectorList As New List(Of SectorInfo)
        Dim speedTrapList As New List(Of SpeedTrapInfo)
        Dim speedSectorList As New List(Of SectorInfo)

        If sessionConfig IsNot Nothing AndAlso sessionConfig.inters IsNot Nothing Then
            Dim interIndex As Integer = 0
            For Each inter As TrackSectorDefinition In sessionConfig.inters
                ' Counted for every entry, including unnamed or skipped ones, so the index stays
                ' the entry's position. The third inter therefore maps to the inter_3 field of a
                ' passing.
                interIndex += 1

                If Not String.IsNullOrEmpty(inter.name) Then
                    If inter.type = 0 Then
#Disable Warning BC42016
                        ' Normal sector
                        Dim sectorLength As Double = inter.distance
                        ' With sectors of 1500, 0 and 2000 the lengths become 1500, 1000 and 2000,
                        ' so the track length passed below is 4500.
                        If sectorLength <= 0 Then sectorLength = 1000 ' Default length if not specified
#Enable Warning BC42016
                        ' The two flags are whether the sector's end loop and its start loop are
                        ' loop "1", the start/finish loop id used in HandlePassingMessage.
                        sectorList.Add(New SectorInfo(inter.name,
                                                      inter.startLoop,
                                                      inter.endLoop,
                                                      sectorLength,
                                                      inter.endLoop = "1",
                                                      inter.startLoop = "1"))
                    ElseIf inter.type = 1 Then
                        ' Speed trap
                        Dim speedTrapLength As Double = inter.distance
                        ' When two traps share an end loop, the first keeps the maps and the later
                        ' one is only logged, though it still appears in the trap lists.
                        If _speedTrapEndLoop.ContainsKey(inter.endLoop) OrElse
                           _speedTrapIndex.ContainsKey(inter.endLoop) Then
                            logger.InfoExt("{D0EC8F02-1A9B-4BF7-CD3E-2C6FBE0A1F2D}",
                                           $"Duplicate speed trap endLoop detected. Loop: {inter.endLoop}, Existing: {_speedTrapEndLoop(inter.endLoop)}, New: {inter.name}")
                        Else
                            _speedTrapEndLoop(inter.endLoop) = inter.name
                            _speedTrapIndex(inter.endLoop) = interIndex
                        End If

                        speedSectorList.Add(New SectorInfo(inter.name,
                                                           inter.startLoop,
                                                           inter.endLoop,
                                                           speedTrapLength,
                                                           inter.endLoop = "1",
                                                           inter.startLoop = "1"))
                        ' Trap indices follow the order traps are added, starting at 0.
                        speedTrapList.Add(New SpeedTrapInfo(inter.name, speedTrapList.Count))
                    End If
                End If
            Next
        End If

        ' Add speed traps from external feed
        For Each speedTrap As SpeedTrapInfo In myFeedManager.GetSpeedTraps()
            speedTrapList.Add(speedTrap)
        Next

        If speedTrapList.Count = 0 Then
            ' With no traps configured, a single "Speed1" trap is declared; HandlePassingMessage
            ' reports inter_5 under that name when the speed-trap map is empty.
            speedTrapList.Add(New SpeedTrapInfo("Speed1", 0))
        End If

        Dim allSectors As New List(Of SectorInfo)
        ' Only the feed manager's sectors are merged here, keeping the first sector of each name.
        For Each sector In myFeedManager.GetSectors()
            If Not allSectors.Any(Function(x) x.SectorName = sector.SectorName) Then
                allSectors.Add(sector)
            End If
        Next

        Return New AdvTrackInformationMessage(sectorList, New List(Of SectorInfo), New List(Of SectorInfo),
                                                      speedTrapList, allSectors, "FIM EWC Track",
                                                      sectorList.Sum(Function(x) x.SectorLength), 1, "1", False)
    End Function

    ''' <summary>
    ''' For each competitor it emits a class message when a category is set, then a competitor
    ''' message, then one driver message per usable driver name. It also records each car's driver
    ''' names and 1-based current driver for later driver-change messages.
    ''' </summary>
    Private Function HandleRankingMessage(rankingObjects As FIMEWC.RankingObject()) As List(Of BaseTimingMessage)
        Dim classCollection As New List(Of BaseTimingMessage)
        For Each r As FIMEWC.RankingObject In rankingObjects
            Dim careerClassID As String = If(String.IsNullOrEmpty(r.cat), "Unknown", r.cat)
            If careerClassID <> "Unknown" Then
                classCollection.Add(New ClassInformationMessage(careerClassID, careerClassID))
            End If
            If r.team Is Nothing Then
                ' Null team and vehicle become empty strings before being passed on.
                r.team = ""
            End If
            If r.vehicle Is Nothing Then
                r.vehicle = ""
            End If
            classCollection.Add(New CompetitorMessage(r.number, r.number, 1, 0, careerClassID, r.team,
                                                      r.vehicle))
            Dim driverIndex As Integer = 0
            For Each driver As String In If(r.driver_names, New List(Of String))
                ' Empty names and names equal to the team name, ignoring case, are skipped but
                ' still take up an index position.
                If Not String.IsNullOrEmpty(driver) AndAlso String.Compare(driver, r.team, True) <> 0 Then
                    Dim driverNameIndex As New DriverNameIndex() With {
                        .DriverIndex = driverIndex,
                        .DriverName = driver
                    }
                    ' Each refresh replaces the entry for the same index, so
                    ' EmitDriverUpdateIfKnown finds the latest name for an index.
                    If CarDriverNames.ContainsKey(r.number) Then
                        CarDriverNames(r.number).RemoveAll(Function(d) d.DriverIndex = driverIndex)
                        CarDriverNames(r.number).Add(driverNameIndex)
                    Else
                        CarDriverNames.Add(r.number, New List(Of DriverNameIndex) From {driverNameIndex})
                    End If
                    ' current_driver is 1-based, so a value of 2 marks the driver at index 1 as
                    ' current.
                    If r.current_driver = driverIndex + 1 Then
                        If CarCurrentDriver.ContainsKey(r.number) Then
                            CarCurrentDriver(r.number) = r.current_driver
                        Else
                            CarCurrentDriver.Add(r.number, r.current_driver)
                        End If
                    End If
#Disable Warning BC42016
                    classCollection.Add(New DriverMessage("", driver, r.number, r.current_driver = driverIndex + 1))
#Enable Warning BC42016
                End If
                driverIndex += 1
            Next
        Next

        Return classCollection
    End Function

    ''' <summary>
    ''' Maps the race flag text to a track status; unknown flag text keeps the previous status. It
    ''' always returns one heartbeat at elapsed_time converted from milliseconds, unless the input
    ''' is Nothing, which gives an empty list.
    ''' </summary>
    Private Function HandleRaceInfoMessage(raceInfo As RaceInfoObject) As List(Of BaseTimingMessage)
        Dim messageList As New List(Of BaseTimingMessage)

        If raceInfo Is Nothing Then Return messageList

        Select Case raceInfo.race_flag
            Case "GREEN FLAG"
                _trackStatus = eTrackStatus.GREEN
            Case "SAFETY CAR"
                _trackStatus = eTrackStatus.SLOW_SPEED
            Case "RED FLAG"
                _trackStatus = eTrackStatus.RED_FLAG
            Case "CHECKERED FLAG"
                If _checkeredFlagElapsedTime = -1 Then
                    ' Only the first checkered flag sets the time. For example, an elapsed_time of
                    ' 21600000 ms is stored as 21600 seconds.
                    _checkeredFlagElapsedTime = CDbl(raceInfo.elapsed_time) / 1000
                End If
                _trackStatus = eTrackStatus.CHECKERED
            Case "STOP"
                _trackStatus = eTrackStatus.CHECKERED
        End Select

        Dim sessionTime As Double = CDbl(raceInfo.elapsed_time) / 1000

        messageList.Add(
            New HeartbeatMessage(_trackStatus, -1, -1, sessionTime, sessionTime))
        Return messageList
    End Function

    ''' <summary>
    ''' Converts one page of passings. loopPassings becomes True only for a full page of exactly
    ''' 1024, so the caller requests the next page. lastPassingId ends at the last passing's
    ''' data_id, including passings that were filtered out.
    ''' </summary>
    Private Function HandlePassingMessage(passingObjects As PassingObject2(), ByRef loopPassings As Boolean, ByRef lastPassingId As Integer) As List(Of BaseTimingMessage)
        If passingObjects.Count = 1024 Then
            loopPassings = True
        Else
            loopPassings = False
        End If

        Dim messageList As New List(Of BaseTimingMessage)
        For Each p As PassingObject2 In passingObjects
            lastPassingId = p.data_id
            ' Skips passings without a car number, with no or zero race time, and for cars already
            ' finished.
            If p.number IsNot Nothing AndAlso p.race_time IsNot Nothing AndAlso p.race_time <> 0 AndAlso Not _listOfCarsThatCrossedTheChequeredFlag.Contains(p.number) Then
                Dim sessionTime As Double = CDbl(p.race_time) / 1000
                Dim lap As Integer = If(p.lap, 0)

                ' A driver update is emitted when a car's positive current_driver differs from the
                ' stored one, or when the car has not been seen before.
                If p.current_driver IsNot Nothing AndAlso CInt(p.current_driver) > 0 Then
                    If CarCurrentDriver.ContainsKey(p.number) AndAlso CarCurrentDriver(p.number) <> p.current_driver Then
                        CarCurrentDriver(p.number) = p.current_driver
                        EmitDriverUpdateIfKnown(messageList, p.number, p.current_driver, sessionTime)
                    ElseIf Not CarCurrentDriver.ContainsKey(p.number) Then
                        CarCurrentDriver.Add(p.number, p.current_driver)
                        EmitDriverUpdateIfKnown(messageList, p.number, p.current_driver, sessionTime)
                    End If
                End If

                ' The loop id combines stopwatch and loop. Stopwatch 0, loop 1 gives "1", which is
                ' start/finish, and stopwatch 1, loop 3 gives "103".
                Dim loopID As String = CStr((p.stopwatch_index * 100) + p.loop_id)

                If loopID = "1" Then
                    ' A lap_time of -3 also suppresses the crossing.
                    If sessionTime > StartFinishThreshold AndAlso p.lap_time IsNot Nothing AndAlso CInt(p.lap_time) <> -3 Then
                        ' on some reason, we get an extra crossing of the S/F line here, where all data is zero...
                        messageList.Add(New AdvSectorTimeLineCrossing(p.number, loopID, -1, -1, True, sessionTime, False))
                        messageList.Add(New BasicTimeCrossingMessage(p.number, Double.MaxValue, sessionTime, False, False))
                        messageList.Add(New LaptimeResultsUpdateMessage(p.number, lap, -1, -1, -1, sessionTime))
                        messageList.AddRange(myFeedManager.ProcessExternalLoopCrossing(p.number, loopID, 0, sessionTime))
                        Dim isLeaderOnLapOne As Boolean? = p.pos = 1
                        Dim isLeaderWithCheckeredFlag As Boolean? = isLeaderOnLapOne AndAlso _trackStatus = eTrackStatus.CHECKERED

                        Dim isLeaderOnLastLap As Boolean? = isLeaderWithCheckeredFlag AndAlso _checkeredFlagElapsedTime > 0
                        If isLeaderOnLastLap Is Nothing OrElse isLeaderOnLastLap Then
                            ' Race is finished
                            If sessionTime >= _checkeredFlagElapsedTime AndAlso isLeaderOnLastLap IsNot Nothing Then
                                messageList.Add(New HeartbeatMessage(eTrackStatus.CHECKERED, -1, -1, sessionTime, sessionTime))
                                _isRaceFinished = True
                            End If
                        End If
                        ' Once the race is finished it stays finished until the session changes,
                        ' so every later start/finish crossing adds that car. For example, with
                        ' the checkered flag at 21600 s and the leader crossing at 21630 s, a car
                        ' crossing at 21650 s is added and its later passings are dropped.
                        If _isRaceFinished Then
                            _listOfCarsThatCrossedTheChequeredFlag.Add(p.number)
                        End If
                    End If
                Else
                    If p.status_img = "_PitIn" Then
                        ' The pit crossing uses the dedicated pit passing time in milliseconds
                        ' when present, otherwise the passing's race time.
                        Dim sessionCrossingTime As Double = If(p.pit_in_passing Is Nothing, sessionTime, CDbl(p.pit_in_passing) / 1000)
                        ' Duplicated the sector time
                        messageList.Add(New PitInMessage(p.number, sessionCrossingTime, sessionCrossingTime))
                        ' The lap time is the sum of the first three inter times. For example,
                        ' 30000 + 40000 + 35000 ms gives 105 s, and if any of them is missing the
                        ' lap time is MaxValue.
                        Dim carLapTime As Double = If(p.inter_1 Is Nothing OrElse
                                                      p.inter_2 Is Nothing OrElse
                                                      p.inter_3 Is Nothing, Double.MaxValue,
                                                      (CDbl(p.inter_1) + CDbl(p.inter_2) + CDbl(p.inter_3)) / 1000)
                        messageList.Add(
                            New BasicTimeCrossingMessage(p.number, carLapTime, sessionCrossingTime, True, False))
                    ElseIf p.status_img = "_PitOut" Then
                        Dim sessionCrossingTime As Double = If(p.pit_out_passing Is Nothing, sessionTime, CDbl(p.pit_out_passing) / 1000)
                        messageList.Add(New PitOutMessage(p.number, sessionCrossingTime, -1, sessionCrossingTime))
                    Else
                        ' If this is the car's first sector passing, make sure it also passes the S/F line at the appropriate time
                        ' (Services may start part-way through a race so we may not have been tracking the car when it first crossed the S/F HERE)
                        If Not CarsWithLaps.Contains(p.number) Then
                            messageList.Add(
                                New AdvSectorTimeLineCrossing(p.number, "1", -1, -1, True, 0, False))
                            messageList.AddRange(myFeedManager.ProcessExternalLoopCrossing(p.number, "1", 0, sessionTime))
                        End If

                        messageList.Add(
                            New AdvSectorTimeLineCrossing(p.number, loopID, -1, -1, False, sessionTime, False))
                        messageList.AddRange(myFeedManager.ProcessExternalLoopCrossing(p.number, loopID, 0, sessionTime))
                    End If
                End If

                ' Speed comes from the inter_N field given by the trap's position in the config;
                ' positions above 10 give no value.
                If _speedTrapEndLoop.Keys.Contains(loopID) Then
                    Dim speedTrapValue As Double? = Nothing
                    If _speedTrapIndex.ContainsKey(loopID) Then
                        speedTrapValue = Nothing
                        Select Case _speedTrapIndex(loopID)
                            Case 1
                                speedTrapValue = p.inter_1
                            Case 2
                                speedTrapValue = p.inter_2
                            Case 3
                                speedTrapValue = p.inter_3
                            Case 4
                                speedTrapValue = p.inter_4
                            Case 5
                                speedTrapValue = p.inter_5
                            Case 6
                                speedTrapValue = p.inter_6
                            Case 7
                                speedTrapValue = p.inter_7
                            Case 8
                                speedTrapValue = p.inter_8
                            Case 9
                                speedTrapValue = p.inter_9
                            Case 10
                                speedTrapValue = p.inter_10
                        End Select
                    End If
                    If speedTrapValue IsNot Nothing Then
                        ' Just in case one day people want the speed on the start finish line.
                        messageList.Add(New SpeedTrapCrossingMessage(p.number, _speedTrapEndLoop(loopID),
                                                                     CDbl(speedTrapValue), -1, -1, sessionTime, True))
                    End If

                ElseIf _speedTrapEndLoop.Count = 0 Then
                    ' We don't have speed trap info so check for inter 5 data
                    If p.inter_5 IsNot Nothing Then
                        If p.inter_5 > 0 Then
                            messageList.Add(New SpeedTrapCrossingMessage(p.number, "Speed1", p.inter_5, -1, -1, sessionTime, True))
                        End If
                    End If
                End If

                ' Every accepted passing also produces a heartbeat at its session time with track
                ' status UNKNOWN.
                messageList.Add(New HeartbeatMessage(eTrackStatus.UNKNOWN, -1, -1, sessionTime, sessionTime))

                ' Marked after the passing is processed, so the synthetic start/finish crossing
                ' above is only added for the car's first accepted passing.
                If Not CarsWithLaps.Contains(p.number) Then
                    CarsWithLaps.Add(p.number)
                End If
            End If
        Next

        Return messageList

    End Function

    ''' <summary>
    ''' A driver name and its 0-based position in the competitor's driver_names list.
    ''' </summary>
    Private Class DriverNameIndex
        Public DriverIndex As Integer
        Public DriverName As String
    End Class

    ''' <summary>
    ''' Converts the 1-based driver index to 0-based and emits an update for the first stored name
    ''' at that position. If the competitor list has not supplied names for the car yet, nothing is
    ''' emitted.
    ''' </summary>
    Private Sub EmitDriverUpdateIfKnown(ByVal messages As List(Of BaseTimingMessage), ByVal carNumber As String, ByVal driverIndex  As Integer?, ByVal sessionTime As Double)
        If driverIndex IsNot Nothing AndAlso CarDriverNames.ContainsKey(carNumber) Then
            For Each driver In CarDriverNames(carNumber)
                If driver.DriverIndex = driverIndex - 1 Then
                    messages.Add(New DriverUpdateMessage(carNumber, driverIndex - 1, driver.DriverName, sessionTime))
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Must be called before Start; every poll sends its requests through this callback.
    ''' </summary>
    Public Sub Initialize(makeRequestCallback As Func(Of BaseHttpRequest, BaseHttpResponse)) Implements IHttpEndPointMessageParser.Initialize
        _httpRequestCallback = makeRequestCallback
    End Sub

    ''' <summary>
    ''' The first poll runs one interval after Start, and each later poll runs one interval after
    ''' the previous one finishes.
    ''' </summary>
    Public Sub Start() Implements IHttpEndPointMessageParser.Start
        _timer = New Threading.Timer(New Threading.TimerCallback(AddressOf HandleTimerCallback), Nothing, _timerInterval, -1)
        _timer.Change(_timerInterval, -1)

    End Sub

    ''' <summary>
    ''' Only sets the flag; a poll already running finishes and sends its batch, and the next tick
    ''' does nothing and stops the cycle.
    ''' </summary>
    Public Sub [Stop]() Implements IHttpEndPointMessageParser.Stop
        _isStopping = True
    End Sub
End Class
