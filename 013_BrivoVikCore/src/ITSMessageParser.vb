' Converts ITS timing data into timing messages, either by polling an HTTP endpoint about once a
' second or by replaying the raw JSON responses recorded during that polling. Each poll tick
' fetches the session. On a session change it resets all per-session state and fetches the track
' configuration. It fetches rankings for a new session and periodically after that, then drains
' race-info, race-control and passing data page by page using id cursors. The handlers share
' state: race info sets the green-flag start time, track status and checkered time that the
' race-control and passing handlers read, and rankings fill the driver tables that passings use to
' report driver changes. A tick's output is sorted by session time, prefixed with the raw
' responses tagged FIRST and LAST, and raised as one event; the replay path uses those tags to
' rebuild the same grouping.
Imports BrivoVik.Core.Definitions.Communication.ITS
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.Enums
Imports Newtonsoft.Json
Imports BeldeVel.Core.NETStandard.Logging
Imports System.Threading



<TSMessageParser("{699980F2-6C75-4120-9D18-0D183AC304FF}", "ITS", "1.0.0")>
Public Class ITSMessageParser
    Implements IDatabaseReplayTSMessageParser
    Implements IHttpEndPointMessageParser

#Region "Instance Variables"
    Private Shared ReadOnly logger As ExtendedLogger = CType(NLog.LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)

    ''' <summary>
    ''' One-shot timer: it is created with period -1, so it fires once, and each tick re-arms it
    ''' through ResetTimer; ticks therefore never overlap.
    ''' </summary>
    Private _timer As Timer
    ''' <summary>
    ''' Delay in milliseconds from the end of one tick to the start of the next, so the real poll
    ''' period is this plus the time the tick's HTTP calls take.
    ''' </summary>
    Private Const _timerInterval As Integer = 1000

    ''' <summary>
    ''' Pit-lane start and end loop ids, as strings, taken from the configuration;
    ''' HandlePassingMessage matches computed sector ids against them, and while they are empty they
    ''' match no passing.
    ''' </summary>
    Private _pitInTimeLine As String = ""
    Private _pitOutTimeLine As String = ""
    ''' <summary>
    ''' Epoch seconds of the first GREEN FLAG race-info entry; 0.0 means no green flag has been seen
    ''' yet, and race-info and race-control session times stay 0 until it is set.
    ''' </summary>
    Private _sessionStartTime As Double = 0.0
    ''' <summary>
    ''' Speed-trap lookups keyed by the trap's end loop id: one gives the trap name, the other its
    ''' 1-based position in the configuration's inters list, which selects the inter_N field of a
    ''' passing.
    ''' </summary>
    Private _speedTrapEndLoop As New Dictionary(Of String, String)
    Private _speedTrapIndex As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Assigned by Initialize and used for every HTTP call; if a tick runs before Initialize, the
    ''' call throws and the tick is only logged.
    ''' </summary>
    Private _httpRequestCallback As Func(Of BaseHttpRequest, BaseHttpResponse)
    ''' <summary>
    ''' Seconds of race time before which start/finish crossings produce no lap messages.
    ''' </summary>
    Private Const StartFinishThreshold As Double = 30.0
    ''' <summary>
    ''' Counts completed ticks from 0 to 60; at 60 rankings are refetched and it returns to 0, so
    ''' rankings refresh on every 61st completed tick.
    ''' </summary>
    Private _timerCounter As Integer = 0

    Private _apiKey As String
    Private _championshipId As String
    Private _seasonId As String
    Private _eventId As String
    Private _userDefinedSessionId As String

    ''' <summary>
    ''' Session currently tracked. Setting it to 0 after a failed configuration or ranking fetch
    ''' makes the next tick treat the session as new and repeat the full reset.
    ''' </summary>
    Private _currentSessionId As Integer = 0
    ''' <summary>
    ''' Cursors holding the data_id of the last passing, race-control and race-info entry handled;
    ''' each is sent as lastLoadedDataId so RetrieveDatas returns only newer entries.
    ''' </summary>
    Private _lastPassingId As Integer = 0
    Private _lastMessageId As Integer = 0
    Private _lastRaceInfoId As Integer = 0

    ''' <summary>
    ''' Last flag state from race info; passings read it to detect the finish.
    ''' </summary>
    Private _trackStatus As eTrackStatus
    ''' <summary>
    ''' Race elapsed time, in seconds, of the first CHECKERED FLAG entry; -1.0 until one is seen.
    ''' </summary>
    Private _checkeredFlagElapsedTime As Double = -1.0
    ''' <summary>
    ''' Set by Stop. The tick in progress still completes and re-arms the timer; the next tick
    ''' returns at once without re-arming, which ends polling.
    ''' </summary>
    Private _isStopping As Boolean = False
    ''' <summary>
    ''' Current driver index per car number, and below it each car's usable driver names with their
    ''' index in the ranking's driver_names array.
    ''' </summary>
    Private CarCurrentDriver As New Dictionary(Of String, Integer)
    Private CarDriverNames As New Dictionary(Of String, List(Of DriverNameIndex))

    ''' <summary>
    ''' Cars with at least one processed passing; a car missing from this list whose passing is at
    ''' an intermediate loop first gets a synthetic start-line crossing.
    ''' </summary>
    Private CarsWithLaps As New List(Of String)

    ''' <summary>
    ''' Driver name paired with its position in the ranking's driver_names array. Skipped empty or
    ''' team-named entries still count toward the position, so the index keeps matching
    ''' current_driver.
    ''' </summary>
    Private Class DriverNameIndex
        Public DriverIndex As Integer
        Public DriverName As String
    End Class

    ''' <summary>
    ''' Raised when the configuration response has no cfg, so the host can show the problem.
    ''' </summary>
    Private Event ErrorReceivedFromHttpEndPoint As ErrorReceivedFromHttpEndPointServerHandler Implements IHttpEndPointMessageParser.ErrorReceivedFromHttpEndPointServer

    ''' <summary>
    ''' Supplies extra speed traps and sectors for the track message and turns loop crossings into
    ''' additional messages; it is reset on each new session.
    ''' </summary>
    Protected myFeedManager As New BaseDoubleFeedManager
#End Region



    ''' <summary>
    ''' Reads the API key and the championship, season, event and session selectors from the
    ''' connection's extra settings. A missing key leaves its field Nothing, which interpolates as
    ''' an empty segment in request paths. Errors are logged, not thrown.
    ''' </summary>
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)

        Try
            If aConnectionOptions IsNot Nothing AndAlso aConnectionOptions.AdditionalConnectionInformation IsNot Nothing Then
                If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("ApiKey") Then _apiKey = aConnectionOptions.AdditionalConnectionInformation.Item("ApiKey")
                If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("ChampionshipId") Then _championshipId = aConnectionOptions.AdditionalConnectionInformation.Item("ChampionshipId")
                If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("SeasonId") Then _seasonId = aConnectionOptions.AdditionalConnectionInformation.Item("SeasonId")
                If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("EventId") Then _eventId = aConnectionOptions.AdditionalConnectionInformation.Item("EventId")
                If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("SessionId") Then _userDefinedSessionId = aConnectionOptions.AdditionalConnectionInformation.Item("SessionId")

                ' The feed manager is initialised only when options and their extra settings are
                ' present.
                myFeedManager.Initialize(aConnectionOptions, 1)
            End If
            myListOfCarsThatDidJokerLaps = New List(Of String)
        Catch ex As Exception
            logger.Error(ex, "{0BE050C5-6B38-44C5-89AA-0FC029BCB77F}", "Error processing the CommunicationInterfaceOptions")
        End Try

    End Sub

    ''' <summary>
    ''' Cars that crossed the line after the finish was detected; HandlePassingMessage ignores their
    ''' later passings entirely.
    ''' </summary>
    Private _listOfCarsThatCrossedTheChequeredFlag As New List(Of String)
    ''' <summary>
    ''' Becomes True when the position-1 car crosses the line under the checkered flag at or after
    ''' the checkered time; after that, each car crossing the line is marked finished.
    ''' </summary>
    Private _isRaceFinished As Boolean = False
    ''' <summary>
    ''' Cars already credited with a joker lap, so each car gets at most one JokerMessage per
    ''' session.
    ''' </summary>
    Private myListOfCarsThatDidJokerLaps As List(Of String)
    ''' <summary>
    ''' Highest passing data_id whose raw page was recorded, used to keep the same page from being
    ''' recorded twice as raw text; it persists across sessions.
    ''' </summary>
    Private myLastPassingDataId As Integer = -1

#Region "Event Procssing"

#Region "Timer Callback"
    ''' <summary>
    ''' Runs one poll tick. A failed session, configuration or ranking fetch logs and returns; a
    ''' failed data fetch stops the remaining data streams for this tick. The Finally block re-arms
    ''' the timer in every case.
    ''' </summary>
    Private Sub HandleTimerCallback(state As Object)

        ' Returns before the Try block, so the timer is not re-armed and polling stops.
        If _isStopping Then Return

#Region "Main Handler"
        Try
            Dim aRawMessageList As New List(Of RawTextMessage)
            Dim aTimedMessageList As New List(Of BaseTimingMessage)
            ' Local time stamped on the event and session messages.
            Dim messageReceiveTime As DateTime = DateTime.Now

#Region "Session Messages"
            Dim response As BaseHttpResponse
            Dim sessionID As Integer = -1
            ' "auto" in any letter case, or no value, follows the latest session; any other
            ' value fixes the session.
            If String.IsNullOrEmpty(_userDefinedSessionId) OrElse _userDefinedSessionId.ToLower = "auto" Then
                response = _httpRequestCallback(New HttpGetRequestInfo($"/GetLatestSession/{_championshipId}/{_seasonId}/{_eventId}", GetType(SessionData), GetType(ITS.ErrorObject)))
            Else
                response = _httpRequestCallback(New HttpGetRequestInfo($"/GetSession/{_championshipId}/{_seasonId}/{_eventId}/{_userDefinedSessionId}", GetType(SessionData), GetType(ITS.ErrorObject)))
            End If

            Dim sessionMessages As New List(Of BaseTimingMessage)
            If TypeOf (response) Is HttpSuccessResponse Then
                ' HandleSessionMessage writes the session id into sessionID through its ByRef
                ' parameter.
                sessionMessages = HandleSessionMessage(CType(response.ResponseObject, SessionData), sessionID, messageReceiveTime)
            Else
                logger.Error("{07033427-BC1C-4F44-9DF7-C5B5197B1F4B}", "Http Failure in GetLatestSession or GetSession")
                ResetTimer()
                Return
            End If

            Dim newSession As Boolean = False
            ' A changed id means a new session. Every cursor, sentinel, driver table, speed-trap
            ' map, finish list and the feed manager go back to their initial state before any data
            ' for the new session is handled; only then are the session messages and raw response
            ' queued. On the first tick _currentSessionId is 0, so any real id takes this path.
            If _currentSessionId <> sessionID Then
                _currentSessionId = sessionID
                _sessionStartTime = 0.0
                _lastPassingId = 0
                _lastMessageId = 0
                _lastRaceInfoId = 0
                _checkeredFlagElapsedTime = -1.0
                _isRaceFinished = False
                myListOfCarsThatDidJokerLaps.Clear()
                CarCurrentDriver.Clear()
                CarDriverNames.Clear()
                CarsWithLaps.Clear()
                _listOfCarsThatCrossedTheChequeredFlag.Clear()
                newSession = True
                _speedTrapEndLoop.Clear()
                _speedTrapIndex.Clear()
                myFeedManager.Reset()
                aTimedMessageList.AddRange(sessionMessages)
                aRawMessageList.Add(New RawTextMessage(response.ResponseString))
            End If
#End Region

#Region "Config Messages"
            ' Configuration is fetched only for a new session; it rebuilds the pit loops and
            ' speed-trap maps that the reset just cleared.
            If newSession Then

                response = _httpRequestCallback(New HttpPostRequestInfo(New ItsRequestObject() With {.api_key = _apiKey,
                                                           .championship = _championshipId,
                                                           .event = _eventId,
                                                           .season = _seasonId,
                                                           .session_id = _currentSessionId}, "/RetrieveConfiguration", GetType(SessionConfigResponse), GetType(ITS.ErrorObject)))
                If TypeOf (response) Is HttpSuccessResponse Then
                    ' A missing cfg is reported through the error event but is still passed to
                    ' HandleConfigMessage, which then builds a track message without configured
                    ' sectors or traps. Its raw text is not recorded, so a replay will not see it.
                    If CType(response.ResponseObject, ITS.SessionConfigResponse).cfg Is Nothing Then
                        Dim aErrorMessage As String = $"The session configuration is not defined. We recommend that you contact ITS to inform them of this problem. We will apply a default track configuration (only 1 sector)."

                        RaiseEvent ErrorReceivedFromHttpEndPoint(Me, New ErrorReceivedFromHttpEndPointEventArgs(aErrorMessage))

                        logger.InfoExt("{9B006898-7631-4872-B571-A3173D85A711}", "The session configuration was not defined")
                    Else
                        ' A body of "[]" is not recorded as raw text, here and for every later
                        ' fetch.
                        If String.CompareOrdinal(response.ResponseString, "[]") <> 0 Then aRawMessageList.Add(New RawTextMessage(response.ResponseString))
                    End If
                    aTimedMessageList.AddRange(HandleConfigMessage(CType(response.ResponseObject, ITS.SessionConfigResponse)))
                Else
                    logger.Error("{9793A622-3A60-4E79-BB0B-350B06670427}", "Http Failure in RetrieveConfiguration")
                    ResetTimer()
                    ' Forces the next tick to retry the whole new-session path.
                    _currentSessionId = 0
                    Return
                End If
            End If
#End Region


#Region "Car Ranking Messages"
            ' Rankings are fetched for a new session and whenever the tick counter has reached 60.
            If newSession OrElse _timerCounter = 60 Then
                response = _httpRequestCallback(New HttpPostRequestInfo(New ItsRequestObject() With {.api_key = _apiKey,
                                                           .championship = _championshipId,
                                                           .event = _eventId,
                                                           .season = _seasonId,
                                                           .session_id = _currentSessionId}, "/RetrieveLastRanking", GetType(RankingObject()), GetType(ITS.ErrorObject)))

                If TypeOf (response) Is HttpSuccessResponse Then
                    If String.CompareOrdinal(response.ResponseString, "[]") <> 0 Then aRawMessageList.Add(New RawTextMessage(response.ResponseString))
                    aTimedMessageList.AddRange(HandleRankingMessage(CType(response.ResponseObject, RankingObject())))
                Else
                    logger.Error("{DEA97B04-E10C-49CD-8740-1242DEA30B9E}", "Http Failure in RetrieveLastRanking")
                    ResetTimer()
                    ' Only a new session is rolled back. A failed periodic refresh just ends this
                    ' tick before the counter advances, so the counter stays at 60 and the next
                    ' tick tries again.
                    If newSession Then _currentSessionId = 0
                    Return
                End If
            End If
#End Region

            ' Local list, separate from the replay field of the same name; it collects data
            ' messages from all three streams so they can be sorted together.
            Dim finalDBMessages As New List(Of BaseTimingMessage)

#Region "RaceInfo Messages"
            ' After a failure in one stream, the later streams are skipped for this tick. Messages
            ' already collected are still sent, in step with the cursors that have already
            ' advanced.
            Dim fetchFailed As Boolean = False
            Dim isRaceInfoLoop As Boolean = True
            ' Keeps requesting while a page comes back full at 1024 entries; the handler moves
            ' _lastRaceInfoId to the page's last entry so the next request continues after it.
            ' Example: 1500 new entries arrive as 1024 then 476, which ends the loop; exactly 1024
            ' entries need a third request that comes back empty.
            While isRaceInfoLoop
                response = _httpRequestCallback(New HttpPostRequestInfo(New ItsDataRequestObject() With {.api_key = _apiKey,
                                                          .championship = _championshipId,
                                                          .event = _eventId,
                                                          .season = _seasonId,
                                                          .session_id = _currentSessionId,
                                                          .lastLoadedDataId = _lastRaceInfoId,
                                                          .dataType = "race_info"},
                                                          "/RetrieveDatas", GetType(ITS.RaceInfoObject()), GetType(ITS.ErrorObject)))
                If TypeOf (response) Is HttpSuccessResponse Then
                    If String.CompareOrdinal(response.ResponseString, "[]") <> 0 Then aRawMessageList.Add(New RawTextMessage(response.ResponseString))
                    finalDBMessages.AddRange(HandleRaceInfoMessage(CType(response.ResponseObject, ITS.RaceInfoObject()), isRaceInfoLoop, _lastRaceInfoId))
                Else
                    logger.Error("{2117F2DD-F164-4BD4-BB97-466E50EC69D2}", "Http Failure in RetrieveDatas/race_info")
                    fetchFailed = True
                    Exit While
                End If
            End While
#End Region

#Region "RaceControl Messages"
            ' Race info is drained first because it sets the start time, track status and
            ' checkered time that the race-control and passing handlers read.
            Dim isMsgLoop As Boolean = Not fetchFailed
            While isMsgLoop
                response = _httpRequestCallback(New HttpPostRequestInfo(New ItsDataRequestObject() With {.api_key = _apiKey,
                                                          .championship = _championshipId,
                                                          .event = _eventId,
                                                          .season = _seasonId,
                                                          .session_id = _currentSessionId,
                                                          .lastLoadedDataId = _lastMessageId,
                                                          .dataType = "msg"},
                                                          "/RetrieveDatas", GetType(ITS.RaceControlMessageObject()), GetType(ITS.ErrorObject)))
                If TypeOf (response) Is HttpSuccessResponse Then
                    If String.CompareOrdinal(response.ResponseString, "[]") <> 0 Then aRawMessageList.Add(New RawTextMessage(response.ResponseString))
                    finalDBMessages.AddRange(HandleRaceControlMessage(CType(response.ResponseObject, ITS.RaceControlMessageObject()), isMsgLoop, _lastMessageId))
                Else
                    logger.Error("{A7638852-39B5-4A02-AA90-D0FACF016750}", "Http Failure in RetrieveDatas/msg")
                    fetchFailed = True
                    Exit While
                End If
            End While
#End Region

#Region "Car Passing Messages"
            Dim isPassingLoop As Boolean = Not fetchFailed
            While isPassingLoop
                response = _httpRequestCallback(New HttpPostRequestInfo(New ItsDataRequestObject() With {.api_key = _apiKey,
                                                          .championship = _championshipId,
                                                          .event = _eventId,
                                                          .season = _seasonId,
                                                          .session_id = _currentSessionId,
                                                          .lastLoadedDataId = _lastPassingId,
                                                          .dataType = "passing"},
                                                          "/RetrieveDatas", GetType(ITS.PassingObject2()), GetType(ITS.ErrorObject)))
                If TypeOf (response) Is HttpSuccessResponse Then
                    If String.CompareOrdinal(response.ResponseString, "[]") <> 0 Then
                        Dim theArray As ITS.PassingObject2() = CType(response.ResponseObject, ITS.PassingObject2())
                        ' The raw page is recorded only when its last data_id is past the highest
                        ' one recorded so far.
                        If theArray.Last.data_id > myLastPassingDataId Then
                            aRawMessageList.Add(New RawTextMessage(response.ResponseString))
                            myLastPassingDataId = theArray.Last.data_id
                        End If
                    End If

                    finalDBMessages.AddRange(HandlePassingMessage(CType(response.ResponseObject, ITS.PassingObject2()), isPassingLoop, _lastPassingId))
                Else
                    logger.Error("{90FBA3E5-5996-45D7-B808-E3A81ED60F40}", "Http Failure in RetrieveDatas/passing")
                    fetchFailed = True
                    Exit While
                End If
            End While
#End Region

            ' OrderBy is stable, so messages with equal rounded session time keep their generation
            ' order, for example the line crossing, time crossing and lap update of one passing.
            ' Messages without a session time sort as 0 and come first.
            finalDBMessages = finalDBMessages.OrderBy(Function(x) SessionTimeFromMessage(x)).ToList
            aTimedMessageList.AddRange(finalDBMessages.Cast(Of BaseTimingMessage).ToList)


            ' The first raw response is tagged FIRST and the last LAST, the batch boundaries
            ' ProcessDatabaseStream looks for. With a single raw response, LAST overwrites FIRST.
            ' The raw messages go in front of everything else.
            If aRawMessageList.Count > 0 Then
                aRawMessageList(0) = New RawTextMessage(aRawMessageList(0).MessageTime, aRawMessageList(0).MessageString, "FIRST")
                aRawMessageList(aRawMessageList.Count - 1) = New RawTextMessage(aRawMessageList(aRawMessageList.Count - 1).MessageTime, aRawMessageList(aRawMessageList.Count - 1).MessageString, "LAST")
                aTimedMessageList.InsertRange(0, aRawMessageList)
            End If
            SendMessages(aTimedMessageList)
            ' The counter advances only on ticks that reach this point, so early returns and
            ' exceptions delay the next ranking refresh.
            If _timerCounter = 60 Then
                _timerCounter = 0
            Else
                _timerCounter += 1
            End If


        Catch ex As Exception
            logger.Error(ex, "{F021D8B7-6C2E-4E53-8718-C1017EC8A6D5}", "Error getting data from ITS end point")
        Finally
            ' Also runs after the early returns, which re-arm the timer themselves, so the same
            ' one-interval schedule is just set again.
            ResetTimer()
        End Try
#End Region

    End Sub

    ''' <summary>
    ''' Schedules the next single tick one interval from now; period -1 keeps it from repeating.
    ''' </summary>
    Private Sub ResetTimer()
        _timer.Change(_timerInterval, -1)
    End Sub

    ''' <summary>
    ''' Raises the whole tick's output as one array, in list order.
    ''' </summary>
    Private Sub SendMessages(messages As IEnumerable(Of BaseTimingMessage))
        RaiseEvent SendTimingMessagesEvent(Me, New SendTimingMessagesEventArgs(messages.ToArray))
    End Sub


#End Region


    ''' <summary>
    ''' Returns the index of the first BasicTimeCrossingMessage or AdvSectorTimeLineCrossing so a
    ''' replay can skip the messages before it. If there is none, it returns the list's count, which
    ''' is 0 for an empty list.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(aRawMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        Dim aCount As Integer = 0
        While aCount < aRawMessageList.Count AndAlso
            Not TypeOf (aRawMessageList(aCount)) Is BasicTimeCrossingMessage AndAlso
            Not TypeOf (aRawMessageList(aCount)) Is AdvSectorTimeLineCrossing
            aCount += 1
        End While
        Return aCount
    End Function

    Public Event SendTimingMessagesEvent As EventHandler(Of SendTimingMessagesEventArgs) Implements IHttpEndPointMessageParser.SendTimingMessagesEvent

    ''' <summary>
    ''' Provides no initialization messages and returns Nothing rather than an empty array.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.GetInitializationMessages
        Return Nothing
    End Function

    ''' <summary>
    ''' Replay buffers: one for untimed session, configuration and ranking messages, one for data
    ''' messages that are sorted by session time at LAST.
    ''' </summary>
    Private finalDBMessages As New List(Of BaseTimingMessage)
    Private timedDBMessages As New List(Of BaseTimingMessage)


    ''' <summary>
    ''' Buffers are created on FIRST and after each LAST, and filled on every call. Only LAST returns a result: that
    ''' raw message, then session, configuration and ranking messages, then the time-sorted
    ''' rest. Any other call returns Nothing.
    ''' </summary>
    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream

        If socketID = "FIRST" Then
            finalDBMessages = New List(Of BaseTimingMessage)
            timedDBMessages = New List(Of BaseTimingMessage)
        End If


        ' Trimmed because ProcessMessage routes on the string's leading characters.
        ProcessMessage(streamData.Trim)


        If socketID = "LAST" Then
            ' Same stable sort by rounded session time as live polling.
            timedDBMessages = timedDBMessages.OrderBy(Function(x) SessionTimeFromMessage(x)).ToList
            finalDBMessages.AddRange(timedDBMessages.Cast(Of BaseTimingMessage).ToList)
            ' Only the raw text of this LAST message is reinserted, at the front of the result.
            finalDBMessages.Insert(0, New RawTextMessage(streamData))

            Dim aResult As BaseTimingMessage() = finalDBMessages.ToArray
            finalDBMessages = New List(Of BaseTimingMessage)
            timedDBMessages = New List(Of BaseTimingMessage)
            Return aResult
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Sort key for both live and replay output. CInt rounds to the nearest integer with ties to
    ''' even, so 65.5 becomes 66 and 64.5 becomes 64; message types without a session time get 0.
    ''' </summary>
    Private Function SessionTimeFromMessage(s As BaseTimingMessage) As Integer
        If TypeOf (s) Is ISessionTimeMessage Then
            Return CInt(CType(s, ISessionTimeMessage).SessionTime)
        ElseIf TypeOf (s) Is LaptimeResultsUpdateMessage Then
            Return CInt(CType(s, LaptimeResultsUpdateMessage).SessionTime)
        ElseIf TypeOf (s) Is SpeedTrapCrossingMessage Then
            Return CInt(CType(s, SpeedTrapCrossingMessage).SessionTime)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Routes one recorded raw response by its JSON prefix and keys, testing in order for session,
    ''' configuration, ranking, passing, race info and race control; anything else is ignored. The
    ''' cursor and loop arguments are locals, so replay never pages and leaves the live cursors
    ''' untouched. Shared state such as start time, track status, driver tables and finish lists is
    ''' still updated as in live polling.
    ''' </summary>
    Private Sub ProcessMessage(aMessage As String)
        Dim lastPassingId As Integer = 0
        Dim lastRaceInfoId As Integer = 0
        Dim looppassing As Boolean = False
        Dim loopRaceInfo As Boolean = True
        Dim loopRaceControl As Boolean = True
        Dim messageReceiveTime As DateTime = DateTime.Now

        If aMessage.StartsWith("{""session_id") Then
            Dim aSessionDataResponse As SessionData = JsonConvert.DeserializeObject(Of SessionData)(aMessage)
            ' The session id is written into a local that is then discarded.
            finalDBMessages.AddRange(HandleSessionMessage(aSessionDataResponse, lastRaceInfoId, messageReceiveTime))
        ElseIf aMessage.StartsWith("{""cfg") Then
            Dim aSessionDataResponse As SessionConfigResponse = JsonConvert.DeserializeObject(Of SessionConfigResponse)(aMessage)
            finalDBMessages.AddRange(HandleConfigMessage(aSessionDataResponse))
        ElseIf aMessage.StartsWith("[{""data_id") AndAlso aMessage.Contains("""competitor_id""") AndAlso aMessage.Contains("""driver_names""") Then
            Dim aRankingResponseObject() As RankingObject = JsonConvert.DeserializeObject(Of RankingObject())(aMessage)
            finalDBMessages.AddRange(HandleRankingMessage(aRankingResponseObject))
        ElseIf aMessage.StartsWith("[{""data_id") AndAlso aMessage.Contains("""competitor_id""") Then
            ' Car Passing Message
            Dim aFinalMessages As New List(Of BaseTimingMessage)
            Dim aPassingResponseObject() As PassingObject2 = JsonConvert.DeserializeObject(Of PassingObject2())(aMessage)
            timedDBMessages.AddRange(HandlePassingMessage(aPassingResponseObject, looppassing, lastPassingId))

        ElseIf aMessage.StartsWith("[{""data_id") AndAlso aMessage.Contains("""folder_name""") Then
            Dim aPassingResponseObject() As RaceInfoObject = JsonConvert.DeserializeObject(Of RaceInfoObject())(aMessage)
            timedDBMessages.AddRange(HandleRaceInfoMessage(aPassingResponseObject, loopRaceInfo, lastPassingId))

        ElseIf aMessage.StartsWith("[{""data_id") AndAlso aMessage.Contains("""msg""") Then
            Dim aRaceControlResponseObject() As RaceControlMessageObject = JsonConvert.DeserializeObject(Of RaceControlMessageObject())(aMessage)
            timedDBMessages.AddRange(HandleRaceControlMessage(aRaceControlResponseObject, loopRaceControl, lastPassingId))
        End If

    End Sub
#End Region

#Region "Message Handlers"
    ''' <summary>
    ''' race_type 0 maps to Race, 1 to P1Practice and any other value to Qualifying; the session id
    ''' is also written back through SessionID.
    ''' </summary>
    Private Function HandleSessionMessage(aSessionData As SessionData, ByRef SessionID As Integer, aMessageReceiveTime As DateTime) As List(Of BaseTimingMessage)
        Dim aEventMessage As New EventMessage(aSessionData.folder_name, aMessageReceiveTime)
        '' move to get the session information from the RetrieveLastSession call. The type of session, race name and time of session. Things not in the config call but in the session call
        Dim aSessionType As eSessionType = eSessionType.Qualifying
        If aSessionData.race_type = 0 Then
            aSessionType = eSessionType.Race
        ElseIf aSessionData.race_type = 1 Then
            aSessionType = eSessionType.P1Practice
        End If

        SessionID = aSessionData.session_id
        Dim sessionMessage As New SessionInfoMessage(SessionID, aSessionData.race_name, aSessionType, Me, aMessageReceiveTime)


        Return New List(Of BaseTimingMessage) From {aEventMessage, sessionMessage}
    End Function

    ''' <summary>
    ''' When cfg is present, the pit loops come from its pitLane start and end loops. When cfg is
    ''' Nothing, the previous pit loops stay and the track message gets no configured sectors.
    ''' </summary>
    Private Function HandleConfigMessage(aSessionConfig As SessionConfigResponse) As List(Of BaseTimingMessage)

        If aSessionConfig.cfg IsNot Nothing Then

            _pitInTimeLine = CStr(aSessionConfig.cfg.pitLane.startLoop)
            _pitOutTimeLine = CStr(aSessionConfig.cfg.pitLane.endLoop)

        End If

        Dim aTrackMessage As AdvTrackInformationMessage = BuildTrackMessage(aSessionConfig.cfg)

        Return New List(Of BaseTimingMessage) From {aTrackMessage}
    End Function

    ''' <summary>
    ''' Turns type 0 inters entries into sectors and type 1 entries into speed traps, skipping
    ''' unnamed entries. Track length is the sum of sector lengths, so it is 0 without a
    ''' configuration.
    ''' </summary>
    Private Function BuildTrackMessage(sessionConfig As SessionConfig) As AdvTrackInformationMessage

        Dim aSectorList As New List(Of SectorInfo)
        Dim aSpeedTrapList As New List(Of SpeedTrapInfo)

        Dim aPitInList As New List(Of SectorInfo)
        Dim aPitOutList As List(Of SectorInfo)

        Dim trapIndex As Integer

        If sessionConfig IsNot Nothing Then
            For Each itsTI As TrackSectorDefinition In sessionConfig.inters

                ' Incremented before the name check, so the index is the entry's 1-based position
                ' among all inters entries. Example: inters [sector, unnamed, trap] gives the trap
                ' index 3, which later reads inter_3.
                trapIndex += 1

                If String.IsNullOrEmpty(itsTI.name) Then Continue For
                If itsTI.type = 0 Then
                    Dim sectorLength As Double = itsTI.distance
                    ' A missing or non-positive distance defaults to 1000, so no sector adds 0 or
                    ' a negative length to the track length.
                    If sectorLength <= 0.0 Then sectorLength = 1000.0
                    ' The two flags tell whether the sector ends or starts at loop "1", the
                    ' start/finish id used in HandlePassingMessage.
                    aSectorList.Add(New SectorInfo(itsTI.name, itsTI.startLoop, itsTI.endLoop, sectorLength, itsTI.endLoop = "1", itsTI.startLoop = "1"))
                ElseIf itsTI.type = 1 Then
                    Dim speedTrapDistance As Double = itsTI.distance
                    ' A second trap on the same end loop is logged and keeps the first trap's name
                    ' and index in the maps, yet still appears in the speed-trap list.
                    If _speedTrapEndLoop.ContainsKey(itsTI.endLoop) OrElse _speedTrapIndex.ContainsKey(itsTI.endLoop) Then
                        logger.InfoExt("{F5426CA4-15FD-41CD-9A32-DFDDA225547F}",
                                       $"Duplicate speed trap endLoop detected. Loop: {itsTI.endLoop}, Existing Name: {_speedTrapEndLoop(itsTI.endLoop)}, New Name: {itsTI.name}")
                    Else
                        _speedTrapEndLoop(itsTI.endLoop) = itsTI.name
                        _speedTrapIndex(itsTI.endLoop) = trapIndex
                    End If
                    aPitInList.Add(New SectorInfo(itsTI.name, itsTI.startLoop, itsTI.endLoop, speedTrapDistance, itsTI.endLoop = "1", itsTI.startLoop = "1"))
                    ' Configured traps are numbered in the order they are added, before the feed
                    ' manager's traps are appended.
                    aSpeedTrapList.Add(New SpeedTrapInfo(itsTI.name, aSpeedTrapList.Count))
                End If
            Next
        End If

        For Each aSpeedTrap In myFeedManager.GetSpeedTraps()
            aSpeedTrapList.Add(aSpeedTrap)
        Next

        aPitOutList = New List(Of SectorInfo)
        ' Remove all the duplicates that are at the beginning and ending of the pit lane data
        For Each aPitOutInfo In myFeedManager.GetSectors()
            ' Feed-manager sectors are deduplicated by name, keeping the first occurrence.
            If Not aPitOutList.Any(Function(x) x.SectorName = aPitOutInfo.SectorName) Then aPitOutList.Add(aPitOutInfo)
        Next

        Return New AdvTrackInformationMessage(aSectorList, New List(Of SectorInfo), New List(Of SectorInfo), aSpeedTrapList, aPitOutList, "ITS Track", aSectorList.Sum(Function(x) x.SectorLength), 1, "1", False)
    End Function

    ''' <summary>
    ''' For each car, emits a class message unless the category is empty, a competitor message, and
    ''' one driver message per usable name. It rebuilds that car's driver list so repeated rankings
    ''' do not duplicate names.
    ''' </summary>
    Private Function HandleRankingMessage(rankingObjects() As RankingObject) As List(Of BaseTimingMessage)
        Dim aMessageList As New List(Of BaseTimingMessage)
        For Each aRankingData In rankingObjects
            Dim aClass As String
            If String.IsNullOrEmpty(aRankingData.cat) Then
                aClass = "Unknown"
            Else
                aClass = aRankingData.cat
            End If
            If aClass <> "Unknown" Then
                aMessageList.Add(New ClassInformationMessage(aClass, aClass))
            End If
            ' A null team or vehicle is replaced by an empty string on the ranking object itself.
            If aRankingData.team Is Nothing Then aRankingData.team = ""
            If aRankingData.vehicle Is Nothing Then aRankingData.vehicle = ""
            aMessageList.Add(New CompetitorMessage(aRankingData.number, aRankingData.number, 1, 0, aClass, aRankingData.team, aRankingData.vehicle))
            ' Removed first so the list is rebuilt, not appended to, on each ranking refresh.
            CarDriverNames.Remove(aRankingData.number)
            Dim driverIndex As Integer = 0

            For Each driverName In aRankingData.driver_names
                ' Skips empty names and names equal to the team, ignoring case; driverIndex still
                ' advances for them, so indices keep matching current_driver.
                If Not String.IsNullOrEmpty(driverName) AndAlso
                    String.Compare(driverName, aRankingData.team, True) <> 0 Then
                    Dim aDNI As New DriverNameIndex With {
                        .DriverIndex = driverIndex,
                        .DriverName = driverName
                    }


                    If CarDriverNames.ContainsKey(aRankingData.number) Then
                        CarDriverNames(aRankingData.number).Add(aDNI)
                    Else
                        CarDriverNames.Add(aRankingData.number, New List(Of DriverNameIndex) From {aDNI})
                    End If

                    ' The current driver is recorded only if its index points at a usable name.
                    If aRankingData.current_driver = driverIndex Then
                        If CarCurrentDriver.ContainsKey(aRankingData.number) Then
                            CarCurrentDriver(aRankingData.number) = aRankingData.current_driver
                        Else
                            CarCurrentDriver.Add(aRankingData.number, aRankingData.current_driver)
                        End If
                    End If

                    aMessageList.Add(New DriverMessage("", driverName, aRankingData.number, aRankingData.current_driver = driverIndex))
                End If
                driverIndex += 1


            Next
        Next
        Return aMessageList
    End Function
    ''' <summary>
    ''' Sets the track status from each race flag, keeping the previous status for unknown flags.
    ''' Emits one heartbeat per entry with that status and the seconds since the first green flag. A
    ''' full page of 1024 sets loopRaceInfo to ask for more, and LastRaceInfoId ends at the last
    ''' entry's id.
    ''' </summary>
    Private Function HandleRaceInfoMessage(raceInfoObjects() As RaceInfoObject, ByRef loopRaceInfo As Boolean, ByRef LastRaceInfoId As Integer) As List(Of BaseTimingMessage)

        If raceInfoObjects.Count = 1024 Then
            loopRaceInfo = True
        Else
            loopRaceInfo = False
        End If

        Dim aMessageList As New List(Of BaseTimingMessage)
        Dim ATrackStatus As eTrackStatus = eTrackStatus.Invalid

        For Each raceInfo In raceInfoObjects
            Dim aSessionTime As Integer = 0
            ' Computed before the flag is read, so the entry that sets the start time gets 0.
            ' Example: green flag at epoch 1000.0 and a later entry at 1065.4 give CInt(65.4) =
            ' 65.
            If _sessionStartTime > 0.0 Then aSessionTime = CInt(raceInfo.epoch - _sessionStartTime)

            Select Case raceInfo.race_flag
                Case "GREEN FLAG"
                    If _sessionStartTime = 0.0 Then
                        _sessionStartTime = raceInfo.epoch
                    End If
                    _trackStatus = eTrackStatus.Green
                Case "SAFETY CAR"
                    _trackStatus = eTrackStatus.Yellow
                Case "RED FLAG"
                    _trackStatus = eTrackStatus.Red
                Case "CHECKERED FLAG"
                    ' Retreive the first Checkered message
                    If _checkeredFlagElapsedTime = -1.0 Then
                        ' elapsed_time is in milliseconds; it is stored in seconds so it can be
                        ' compared with a passing's race_time / 1000.
                        _checkeredFlagElapsedTime = raceInfo.elapsed_time / 1000.0
                    End If
                    _trackStatus = eTrackStatus.Checkered
                Case Else

            End Select

            ATrackStatus = _trackStatus

            aMessageList.Add(New HeartbeatMessage(ATrackStatus, -1, -1.0, aSessionTime, aSessionTime))
            LastRaceInfoId = raceInfo.data_id
        Next
        Return aMessageList
    End Function

    ''' <summary>
    ''' Emits one race-control message per entry, with its session time and its time of day. Session
    ''' time is epoch_ms / 1000 minus the green-flag start, or 0 before the start. Time of day is
    ''' those seconds modulo 86400. Example: start 1000 and epoch_ms 1030500 give 30.5. Paging and
    ''' the cursor work as in race info.
    ''' </summary>
    Private Function HandleRaceControlMessage(raceControlObjects() As RaceControlMessageObject, ByRef loopRaceControl As Boolean, ByRef LastMessageId As Integer) As List(Of BaseTimingMessage)

        If raceControlObjects.Count = 1024 Then
            loopRaceControl = True
        Else
            loopRaceControl = False
        End If

        Dim aMessageList As New List(Of BaseTimingMessage)

        For Each aRaceControlObject In raceControlObjects

            Dim aSessionTime As Double = 0.0
            If _sessionStartTime = 0.0 Then
                aSessionTime = 0
            Else
                aSessionTime = (aRaceControlObject.epoch_ms / 1000.0) - _sessionStartTime
            End If
            aMessageList.Add(New GeneralRaceControlMessage(aRaceControlObject.msg, aSessionTime, (aRaceControlObject.epoch_ms / 1000.0) Mod 86400.0))
            LastMessageId = aRaceControlObject.data_id

        Next
        Return aMessageList
    End Function


    ''' <summary>
    ''' Turns each passing into driver updates, line, pit or sector crossings, speed-trap and joker
    ''' messages, plus a heartbeat. Finished cars and passings without a car number produce nothing.
    ''' Paging at 1024 and the cursor work as in the other data handlers.
    ''' </summary>
    Private Function HandlePassingMessage(passingObjects() As PassingObject2, ByRef loopPassings As Boolean, ByRef LastPassingId As Integer) As List(Of BaseTimingMessage)

        If passingObjects.Count = 1024 Then
            loopPassings = True
        Else
            loopPassings = False
        End If

        Dim aMessageList As New List(Of BaseTimingMessage)

        For Each aPassingObject In passingObjects

            ' The cursor is advanced first, so passings that are skipped are still moved past.
            LastPassingId = aPassingObject.data_id
            If aPassingObject.number Is Nothing Then Continue For

            Dim carNumber As String = aPassingObject.number

            ' Check if the CarNumber is in the list of Jokers messages
            Dim CarHasDoneJoker As Boolean = CType(JsonConvert.DeserializeObject(Of ITS.AllData)(aPassingObject.all_data), ITS.AllData).BoucleJoker = 1 AndAlso
                Not myListOfCarsThatDidJokerLaps.Contains(carNumber)

            ' Finished cars are skipped completely, the heartbeat included; only the cursor
            ' moves.
            If Not _listOfCarsThatCrossedTheChequeredFlag.Contains(carNumber) Then
                ' race_time is in milliseconds; this session time is relative to the race, unlike
                ' the epoch-based times of race info and race control.
                Dim sessionTime As Double = aPassingObject.race_time / 1000.0
                Dim lapCount As Integer = aPassingObject.lap
                ' Need to add in the query to get the current driver for the car. So the track timing messages are
                ' populated with the correct driver information. Only Changes are supported.
                If CarCurrentDriver.ContainsKey(carNumber) Then
                    ' Only a change from the recorded driver emits an update. The update passes
                    ' current_driver minus one (2 becomes 1), while the name is found by matching
                    ' current_driver itself against the ranking index.
                    If aPassingObject.current_driver.HasValue AndAlso CarCurrentDriver(carNumber) <> aPassingObject.current_driver.Value Then
                        CarCurrentDriver(carNumber) = aPassingObject.current_driver

                        ' Check if any of the configuration data needs to be updated for this change. Session Time for
                        ' this message should correspond one to one with a generated car message
                        If CarDriverNames.ContainsKey(aPassingObject.number) Then
                            Dim aDriverNames As List(Of DriverNameIndex) = CarDriverNames(aPassingObject.number)
                            For Each aDNI In aDriverNames
                                If aDNI.DriverIndex = aPassingObject.current_driver Then
                                    aMessageList.Add(New DriverUpdateMessage(carNumber, aPassingObject.current_driver - 1, aDNI.DriverName, sessionTime))
                                    Exit For
                                End If
                            Next
                        End If

                    End If
                ElseIf aPassingObject.current_driver.HasValue Then
                    ' The first time a car's driver is seen, an update is emitted too, provided
                    ' the ranking listed that name.
                    CarCurrentDriver.Add(carNumber, aPassingObject.current_driver)

                    ' Check if any of the configuration data needs to be updated for this change. Session Time for
                    ' this message should correspond one to one with a generated car message
                    If CarDriverNames.ContainsKey(aPassingObject.number) Then
                        Dim aDriverNames As List(Of DriverNameIndex) = CarDriverNames(aPassingObject.number)
                        For Each aDNI In aDriverNames
                            If aDNI.DriverIndex = aPassingObject.current_driver Then
                                aMessageList.Add(New DriverUpdateMessage(carNumber, aPassingObject.current_driver - 1, aDNI.DriverName, sessionTime))
                                Exit For
                            End If
                        Next
                    End If

                End If


                ' The sector id combines stopwatch and loop: stopwatch 2 with loop 5 gives "205",
                ' and stopwatch 0 with loop 1 gives "1", the start/finish line.
                Dim sectorId As String = CStr(aPassingObject.stopwatch_index * 100 + aPassingObject.loop_id)
                ' Cases are tried in order, so "1" wins even if a pit loop shares that id, and any
                ' unmatched id is handled as an intermediate loop.
                Select Case sectorId
                    Case "1"
                        ' A line crossing in the first 30 s of race time, or with lap_time -3,
                        ' produces no lap messages, though the heartbeat and CarsWithLaps update
                        ' below still happen.
                        If sessionTime > StartFinishThreshold Then
                            If aPassingObject.lap_time <> -3 Then
                                'Put in a Start / Finish
                                aMessageList.Add(New AdvSectorTimeLineCrossing(carNumber, sectorId, -1.0, -1.0, True, sessionTime, False))
                                aMessageList.Add(New BasicTimeCrossingMessage(carNumber, Double.MaxValue, sessionTime, False, False))
                                aMessageList.Add(New LaptimeResultsUpdateMessage(carNumber, lapCount, -1.0, -1.0, -1, sessionTime))
                                ' The joker is credited at the next valid line crossing after
                                ' all_data reports BoucleJoker = 1, once per car.
                                If CarHasDoneJoker Then
                                    myListOfCarsThatDidJokerLaps.Add(carNumber)
                                    aMessageList.Add(New JokerMessage(carNumber, lapCount))
                                End If
                                aMessageList.AddRange(myFeedManager.ProcessExternalLoopCrossing(carNumber, sectorId, 0.0, sessionTime))

                                ' The race counts as finished only when this is the position-1
                                ' car, the track is Checkered and race time is at or past the
                                ' first checkered time. Example: checkered at 3600.0 s and the
                                ' leader crossing at 3612.4 s emit the checkered heartbeat.
                                Dim shouldHaveFinishedTheRace As Boolean? = (aPassingObject.pos = 1) AndAlso
                                    _trackStatus = eTrackStatus.Checkered
                                If shouldHaveFinishedTheRace Is Nothing OrElse shouldHaveFinishedTheRace.Value Then

                                    If sessionTime >= _checkeredFlagElapsedTime AndAlso
                                        shouldHaveFinishedTheRace IsNot Nothing Then

                                        aMessageList.Add(New HeartbeatMessage(eTrackStatus.Checkered, -1, -1.0, sessionTime, sessionTime))
                                        _isRaceFinished = True
                                    End If
                                End If

                                ' From then on, each car crossing the line, the leader included,
                                ' is marked finished, and its later passings are dropped.
                                If _isRaceFinished Then
                                    _listOfCarsThatCrossedTheChequeredFlag.Add(carNumber)
                                End If
                            End If
                        End If
                    Case _pitInTimeLine
                        aMessageList.Add(New PitInMessage(carNumber, sessionTime, sessionTime))
                        ' A pit-in with lap_time -3 gets no time-crossing message.
                        If aPassingObject.lap_time <> -3 Then
                            aMessageList.Add(New BasicTimeCrossingMessage(carNumber, Double.MaxValue, sessionTime, True, False))
                        End If
                    Case _pitOutTimeLine
                        aMessageList.Add(New PitOutMessage(carNumber, sessionTime, -1.0, sessionTime))
                    Case Else

                        ' A car whose first processed passing is at an intermediate loop first
                        ' gets a synthetic start-line crossing at session time 0, so a lap start
                        ' comes before the sector crossing.
                        If Not CarsWithLaps.Contains(carNumber) Then
                            aMessageList.Add(New AdvSectorTimeLineCrossing(carNumber, "1", -1.0, -1.0, True, 0.0, False))
                            aMessageList.AddRange(myFeedManager.ProcessExternalLoopCrossing(carNumber, "1", 0.0, sessionTime))
                        End If

                        aMessageList.Add(New AdvSectorTimeLineCrossing(carNumber, sectorId, -1.0, -1.0, False, sessionTime, False))
                        aMessageList.AddRange(myFeedManager.ProcessExternalLoopCrossing(carNumber, sectorId, 0.0, sessionTime))
                End Select

                ' The speed comes from the inter_N field picked by the trap's position; positions
                ' above 10 give no speed and no message.
                If _speedTrapEndLoop.Keys.Contains(sectorId) Then
                    Dim speedTrapSpeed As Double? = Nothing
                    If _speedTrapIndex.ContainsKey(sectorId) Then
                        Select Case _speedTrapIndex(sectorId)
                            Case 1
                                speedTrapSpeed = aPassingObject.inter_1
                            Case 2
                                speedTrapSpeed = aPassingObject.inter_2
                            Case 3
                                speedTrapSpeed = aPassingObject.inter_3
                            Case 4
                                speedTrapSpeed = aPassingObject.inter_4
                            Case 5
                                speedTrapSpeed = aPassingObject.inter_5
                            Case 6
                                speedTrapSpeed = aPassingObject.inter_6
                            Case 7
                                speedTrapSpeed = aPassingObject.inter_7
                            Case 8
                                speedTrapSpeed = aPassingObject.inter_8
                            Case 9
                                speedTrapSpeed = aPassingObject.inter_9
                            Case 10
                                speedTrapSpeed = aPassingObject.inter_10
                            Case Else
                                speedTrapSpeed = Nothing
                        End Select
                    End If
                    If speedTrapSpeed IsNot Nothing Then
                        aMessageList.Add(New SpeedTrapCrossingMessage(carNumber, _speedTrapEndLoop(sectorId),
                                                                      speedTrapSpeed.Value, -1.0, -1, sessionTime,
                                                                      True))
                    End If
                End If


                ' Each processed passing also emits a heartbeat with status Invalid at its session
                ' time.
                aMessageList.Add(New HeartbeatMessage(eTrackStatus.Invalid, -1, -1.0, sessionTime, sessionTime))
                ' The cursor was already moved at the top of the loop, for skipped passings
                ' too.
                LastPassingId = aPassingObject.data_id

                ' The car is marked after any processed passing, pit and line crossings included.
                If Not CarsWithLaps.Contains(carNumber) Then CarsWithLaps.Add(carNumber)
            End If
        Next

        Return aMessageList
    End Function

#End Region

#Region "Http Endpoint Interface"
    ''' <summary>
    ''' This function needs to assign the CallBack Function that will be used for all http calls.
    ''' This will be called when the connection is established.
    ''' </summary>
    ''' <param name="makeRequestCallback"></param>
    Public Sub Initialize(makeRequestCallback As Func(Of BaseHttpRequest, BaseHttpResponse)) Implements IHttpEndPointMessageParser.Initialize
        _httpRequestCallback = makeRequestCallback
    End Sub

    ''' <summary>
    ''' This function will be called to start the timing message processing. This typically is after all of the
    ''' Configuration and Initialization Stuff in the Http Server has been completed.
    ''' </summary>
    Public Sub Start() Implements IHttpEndPointMessageParser.Start
        ' Period -1 makes the timer one-shot and the callback re-arms it; the Change on the next
        ' line sets the same schedule again.
        _timer = New Timer(AddressOf HandleTimerCallback, Nothing, _timerInterval, -1)
        _timer.Change(_timerInterval, -1)
    End Sub

    ''' <summary>
    ''' This function will be called when the connection is broken
    ''' </summary>
    Public Sub [Stop]() Implements IHttpEndPointMessageParser.Stop
        ' Only the flag is raised. The timer is not disposed, and a tick in progress still
        ' finishes and sends its messages.
        _isStopping = True
    End Sub
#End Region


End Class
