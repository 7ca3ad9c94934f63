' Polls an HTTP timing service about once a second and turns its answers into timing messages
' raised through SendTimingMessagesEvent. Each tick logs in, reads the event's session list to
' choose the championship and session ids, then fetches that session's crossings and converts only
' the crossings not seen before. Per-session state (announced cars, last crossing per car, sector
' and pit point ids) is rebuilt whenever the event-plus-session name changes. Initialize must
' supply the request callback before Start, and Stop only sets a flag that the next tick checks.
Imports BrivoVik.Core.Definitions
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Communication.Perugia
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports GalveZa.Core.Definitions.Communication.Messages
<TSMessageParser("{A247EBD8-6513-4EDA-815B-7258E0FE1552}", "Perugia API", "1.0.0", False)>
Public Class PerugiaAPIMessageProcessor
    Implements IHttpEndPointMessageParser


    ''' <summary>
    ''' One-shot timer with no period; it is re-armed only after a tick finishes, so ticks never
    ''' overlap.
    ''' </summary>
    Private _timer As Threading.Timer
    ''' <summary>
    ''' Delay in milliseconds between the end of one tick and the start of the next.
    ''' </summary>
    Private Const _timerInterval As Integer = 1000
    ''' <summary>
    ''' Set by Stop or by a login response without a result; nothing in this class clears it again.
    ''' </summary>
    Private _isStopping As Boolean = False

    ''' <summary>
    ''' Supplied by Initialize and used for every request; while it is Nothing each tick throws,
    ''' logs the error and re-arms the timer.
    ''' </summary>
    Private _httpRequestCallback As Func(Of BaseHttpRequest, BaseHttpResponse)

#Region "Events"

    Public Event SendTimingMessagesEvent(sender As Object, e As SendTimingMessagesEventArgs) Implements IHttpEndPointMessageParser.SendTimingMessagesEvent
    Public Event ErrorReceivedFromHttpEndPointServer(sender As Object, e As ErrorReceivedFromHttpEndPointEventArgs) Implements IHttpEndPointMessageParser.ErrorReceivedFromHttpEndPointServer

#End Region

#Region "Class Data Members"

    Protected myFeedManager As New BaseDoubleFeedManager

    Private Shared ReadOnly logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger =
        CType(NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger)), BeldeVel.Core.NETStandard.Logging.ExtendedLogger)

    Private Shared PERUGIA_API_PROTOCOL_ID As System.Guid = Guid.Parse("{A247EBD8-6513-4EDA-815B-7258E0FE1552}")

#End Region

    ''' <summary>
    ''' Holds "event session", compared on every page to detect a session change.
    ''' </summary>
    Private myCurrentSessionName As String
    Private myEventName As String
    Private mySessionName As String
    Private mySessionStartTime As DateTime
    ''' <summary>
    ''' Competitors already announced in the current session, so their class, competitor and driver
    ''' messages are sent only once.
    ''' </summary>
    Private myListOfCar As List(Of Iscritto)
    ''' <summary>
    ''' Latest crossing time per car number; crossings not later than this are skipped, so repeated
    ''' polls of the same page send nothing twice.
    ''' </summary>
    Private myCarLastCrossing As Dictionary(Of String, DateTime)
    Private myUsername As String = ""
    Private myPassword As String = ""

    ''' <summary>
    ''' Start from the connection options, but HandleSessionPage overwrites the championship and
    ''' session ids on every tick that returns a session list.
    ''' </summary>
    Private myChampionshipId As String
    Private myEventId As String
    Private mySessionId As String

    ''' <summary>
    ''' Stays 0 until GetTrackConfig finds a point of that type; because point 0 is tested first as
    ''' the finish line, a pit line with id 0 never matches.
    ''' </summary>
    Private myPitInTimeLine As Integer
    ''' <summary>
    ''' Point ids of the main sector lines, filled by GetTrackConfig when a session starts.
    ''' </summary>
    Private mySectorsTimeLine As List(Of Integer)
    Private myPitOutTimeLine As Integer

    ''' <summary>
    ''' Leaves the credentials empty and the ids Nothing, so requests are built without them.
    ''' </summary>
    Public Sub New()
        myListOfCar = New List(Of Iscritto)
        myCarLastCrossing = New Dictionary(Of String, Date)
        mySectorsTimeLine = New List(Of Integer)
    End Sub

    ''' <summary>
    ''' Reads optional settings by key; a missing key keeps the default, and an exception is logged
    ''' and skips every key after the one that failed.
    ''' </summary>
    Public Sub New(aConnectionOptions As CommunicationInterfaceOptions)

        myListOfCar = New List(Of Iscritto)
        myCarLastCrossing = New Dictionary(Of String, Date)
        mySectorsTimeLine = New List(Of Integer)

        Try
            If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("Username") Then
                myUsername = aConnectionOptions.AdditionalConnectionInformation("Username")
            End If
            If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("Password") Then
                myPassword = aConnectionOptions.AdditionalConnectionInformation("Password")
            End If
            If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("ChampionshipId") Then
                myChampionshipId = aConnectionOptions.AdditionalConnectionInformation("ChampionshipId")
            End If
            If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("EventId") Then
                myEventId = aConnectionOptions.AdditionalConnectionInformation("EventId")
            End If
            If aConnectionOptions.AdditionalConnectionInformation.ContainsKey("SessionId") Then
                mySessionId = aConnectionOptions.AdditionalConnectionInformation("SessionId")
            End If
        Catch e As Exception
            logger.Error(e, "{EE717D4A-A21B-45A7-83D3-C2D03E5C0883}",
                         "Error processing the CommunicationInterfaceOptions")
        End Try

    End Sub

    ''' <summary>
    ''' Method for handling feed
    ''' </summary>
    Private Sub HandleTimerCallback(state As Object)
        ' Returning before the Try skips ResetTimer, which is what ends polling.
        If _isStopping Then
            Return
        End If
        Try
            Dim login As BaseHttpResponse = _httpRequestCallback.Invoke(New HttpPostRequestInfo(New Perugia.PerugiaRequestObject() With {.username = myUsername, .password = myPassword}, "/api/user/loginClientEsterno", GetType(Perugia.LoginResponse), GetType(ITS.ErrorObject)))


            ' If login is not a success response of the expected type, the later requests still
            ' run, but without a token from this login.
            Dim token As String = ""
            If TypeOf login Is HttpSuccessResponse AndAlso TypeOf login.ResponseObject Is Perugia.LoginResponse Then
                Dim loginResponse = CType(login.ResponseObject, Perugia.LoginResponse)
                ' Login failed: the error is reported and polling is marked to stop, though the
                ' Finally still re-arms the timer once and that next tick exits at the top.
                If loginResponse.Result Is Nothing Then
                    RaiseEvent ErrorReceivedFromHttpEndPointServer(Me, New ErrorReceivedFromHttpEndPointEventArgs(loginResponse.Message))
                    _isStopping = True
                    Return
                End If
                token = CType(login.ResponseObject, Perugia.LoginResponse).Result.Token
            End If

            ' Must come before the crossings request, because HandleSessionPage changes the ids
            ' that request's path is built from.
            Dim result = _httpRequestCallback.Invoke(New HttpGetRequestInfo($"/api/sessione/{myEventId}", GetType(Perugia.RootSession), GetType(ITS.ErrorObject), token))

            If TypeOf result Is HttpSuccessResponse AndAlso TypeOf result.ResponseObject Is Perugia.RootSession Then
                HandleSessionPage(CType(result.ResponseObject, Perugia.RootSession))
            End If

            result = _httpRequestCallback.Invoke(New HttpGetRequestInfo($"/api/transito/{myEventId}/{myChampionshipId}/{mySessionId}", GetType(Perugia.Root), GetType(ITS.ErrorObject), token))

            ' One timestamp is shared by the raw message and every message built from this page.
            Dim dateTime = Date.Now
            Dim messages As New List(Of BaseTimingMessage)

            ' The raw response text is added even when the request failed, so every completed tick
            ' raises at least one message.
            Dim rawTextMessage = New RawTextMessage(dateTime, result.ResponseString)
            messages.Add(rawTextMessage)

            If TypeOf result Is HttpSuccessResponse AndAlso TypeOf result.ResponseObject Is Perugia.Root Then
                messages.AddRange(HandlePage(CType(result.ResponseObject, Perugia.Root), dateTime))
            End If


            SendMessages(messages)
        Catch ex As Exception
            logger.Error(ex, "Error polling the Perugia API")
        Finally
            ResetTimer()
        End Try
    End Sub

    Private Shared sharedlastTimeLine As String = ""

    Private Sub SendMessages(messages As IEnumerable(Of BaseTimingMessage))
        RaiseEvent SendTimingMessagesEvent(Me, New SendTimingMessagesEventArgs(messages.ToArray))
    End Sub

    Private Sub HandleSessionPage(resultsPage As Perugia.RootSession)

        ' Keeps the ids of the first session with stato 1; if none has it, the last session's ids
        ' stay, and an empty list leaves them unchanged.
        For Each sessioniGara In resultsPage.result.sessioniGara
            myChampionshipId = sessioniGara.sessione.garaId
            mySessionId = sessioniGara.sessione.sessioneId
            If sessioniGara.sessione.stato = 1 Then
                Exit For
            End If
        Next
    End Sub

    Private Function HandlePage(resultsPage As Perugia.Root, messageTime As DateTime) As List(Of BaseTimingMessage)
        Dim list = New List(Of BaseTimingMessage)
        Dim trasitiRecordCrossingList = New List(Of KeyValuePair(Of Double, BaseTimingMessage))
        Dim eventName = resultsPage.result.manifestazione.descrizione & " " & resultsPage.result.gara.descrizione
        Dim sessionName = resultsPage.result.sessione.descrizione
        Dim sessionStartString = resultsPage.result.sessione.orarioStart
        ' orario must have a value, otherwise Value throws and the whole tick is logged as an
        ' error.
        Dim sessionStartTime As Date = resultsPage.result.sessione.orario.Value
        Dim runningOrder As Integer = -1

        ' New session: all per-session state is cleared before GetTrackConfig refills the sector
        ' and pit lines. The start time prefers orarioStart and falls back to orario.
        If Not myCurrentSessionName = eventName & " " & sessionName Then
            myListOfCar = New List(Of Iscritto)
            myCarLastCrossing = New Dictionary(Of String, DateTime)
            mySectorsTimeLine = New List(Of Integer)
            myCurrentSessionName = eventName & " " & sessionName
            myEventName = eventName
            mySessionName = sessionName
            If resultsPage.result.sessione.orarioStart Is Nothing Then
                mySessionStartTime = resultsPage.result.sessione.orario.Value
            Else
                mySessionStartTime = resultsPage.result.sessione.orarioStart.Value
            End If

            list.Add(New EventMessage(eventName, messageTime))
            ' Type depends on "race" appearing in the name in any case; a name such as "Gara 1"
            ' gives Qualifying.
            list.Add(New SessionInfoMessage(eventName & sessionName, sessionName,
                                            If(sessionName.ToLower.Contains("race"), eSessionType.Race, eSessionType.Qualifying),
                                            Me, messageTime))
            list.Add(GetTrackConfig(resultsPage.result.manifestazione))
        Else
            ' Same session: the start time is refreshed on each poll, since either value may
            ' change while the session runs.
            If resultsPage.result.sessione.orarioStart Is Nothing Then
                If Not mySessionStartTime = resultsPage.result.sessione.orario Then
                    mySessionStartTime = resultsPage.result.sessione.orario.Value
                End If
            ElseIf Not mySessionStartTime = resultsPage.result.sessione.orarioStart Then
                mySessionStartTime = resultsPage.result.sessione.orarioStart.Value
            End If
        End If

        ' Becomes the largest ts among new crossings; stays -1 when there are none.
        Dim heartbeatTimestamp As Double = -1

        For Each transito In resultsPage.result.transiti
            ' First sighting of a car in this session: its class (if set), the competitor and each
            ' of its drivers are announced before any of its crossings.
            If Not myListOfCar.Contains(transito.iscritto) Then
                Dim catString = "Unknown"
                If transito.iscritto.classe IsNot Nothing Then
                    catString = CType(transito.iscritto.classe, String)
                    ' The class is announced before its car, as the ITS, EWC and RIS parsers do.
                    list.Add(New ClassInformationMessage(catString, catString))
                End If
                list.Add(New CompetitorMessage(transito.iscritto.numero, transito.iscritto.numero, 1, 0, catString, transito.iscritto.team, transito.iscritto.mezzo))
                For Each driver In transito.iscritto.piloti
                    list.Add(New DriverMessage("", driver.nominativo, transito.iscritto.numero, False))
                Next
                myListOfCar.Add(transito.iscritto)
            End If
            For Each crossing In transito.transiti
                ' Within one car the crossings are expected in time order, since the stored time
                ' moves forward with each one and any earlier crossing after it is dropped.
                If Not myCarLastCrossing.ContainsKey(transito.iscritto.numero) OrElse crossing.orario > myCarLastCrossing(transito.iscritto.numero) Then
                    Dim startOfDay As New DateTime(crossing.orario.Year, crossing.orario.Month, crossing.orario.Day)
                    ' Seconds since midnight of the crossing day, e.g. 14:03:25.500 gives 50605.5.
                    Dim sectorTime As Double = (crossing.orario - startOfDay).TotalMilliseconds / 1000
                    ' Seconds since the session start, e.g. a 14:00:00 start and the crossing
                    ' above give 205.5; crossings before the start give negative values.
                    Dim ts As Double = (crossing.orario - mySessionStartTime).TotalMilliseconds / 1000
                    If (ts > heartbeatTimestamp) Then
                        heartbeatTimestamp = ts
                    End If

                    ' A driver message is queued only when the crossing's pilotaId matches one of
                    ' the car's drivers.
                    Dim crossingDriver = transito.iscritto.piloti.Where(Function(x) x.pilotaId = crossing.pilotaId).FirstOrDefault()
                    If crossingDriver IsNot Nothing Then
                        trasitiRecordCrossingList.Add(New KeyValuePair(Of Double, BaseTimingMessage)(ts, New DriverMessage("", crossingDriver.nominativo, transito.iscritto.numero, True)))
                    End If
                    ' Main sector points are checked first, then point 0 as the finish line,
                    ' which also yields a lap crossing, and then the pit lines. A point
                    ' matching none of these sends only the driver message, if any.
                    If mySectorsTimeLine.Contains(crossing.puntoId) Then
                        trasitiRecordCrossingList.Add(New KeyValuePair(Of Double, BaseTimingMessage)(ts, New AdvSectorTimeLineCrossing(transito.iscritto.numero, crossing.puntoId, sectorTime, -1, False, ts, False)))
                    ElseIf crossing.puntoId = 0 Then
                        trasitiRecordCrossingList.Add(New KeyValuePair(Of Double, BaseTimingMessage)(ts, New AdvSectorTimeLineCrossing(transito.iscritto.numero, "0", sectorTime, -1, True, ts, False)))
                        trasitiRecordCrossingList.Add(New KeyValuePair(Of Double, BaseTimingMessage)(ts, New BasicTimeCrossingMessage(transito.iscritto.numero, Double.MaxValue, ts, crossing.box, False)))
                    ElseIf crossing.puntoId = myPitInTimeLine Then
                        trasitiRecordCrossingList.Add(New KeyValuePair(Of Double, BaseTimingMessage)(ts, New PitInMessage(transito.iscritto.numero, ts, sectorTime)))
                    ElseIf crossing.puntoId = myPitOutTimeLine Then
                        trasitiRecordCrossingList.Add(New KeyValuePair(Of Double, BaseTimingMessage)(ts, New PitOutMessage(transito.iscritto.numero, ts, -1, sectorTime)))
                    End If
                    ' Updated for every new crossing, including points that matched no line.
                    myCarLastCrossing(transito.iscritto.numero) = crossing.orario
                End If
            Next
        Next

        ' OrderBy is stable, so messages sharing a timestamp keep the order they were added in.
        trasitiRecordCrossingList = trasitiRecordCrossingList.OrderBy(Function(x) x.Key).ToList()

        ' Sent only when some new crossing lies after the session start, so a page with none, or
        ' only earlier ones, adds no heartbeat.
        If heartbeatTimestamp > 0 Then
            list.Add(New HeartbeatMessage(eTrackStatus.Active, runningOrder, -1, heartbeatTimestamp, -1))
        End If

        ' The heartbeat goes ahead of the crossings, which follow in timestamp order.
        list.AddRange(trasitiRecordCrossingList.Select(Function(kvp) kvp.Value).ToList)

        Return list
    End Function

    ''' <summary>
    ''' Builds sectors from the main points in their listed order. With main points 5 and 9, starts
    ''' are [0,5,9] and ends [5,9,0], giving S1 0-5, S2 5-9 and S3 9-0. S1 is marked as starting at
    ''' the finish and S3 as ending there. Both lists gain one entry per main point plus one, so
    ''' their counts always match.
    ''' </summary>
    Private Function GetTrackConfig(manifestazione As Perugia.Manifestazione) As AdvTrackInformationMessage
        Dim sectors = New List(Of SectorInfo)
        Dim sectorStartList = New List(Of Integer)
        Dim sectorEndList = New List(Of Integer)
        sectorStartList.Add(0)
        For Each punto In manifestazione.puntiManifestazione
            If punto.puntoPrincipale Then
                ' Appends to the list cleared in HandlePage just before this call, so lines from a
                ' previous session do not carry over.
                mySectorsTimeLine.Add(punto.puntoId)
                sectorEndList.Add(punto.puntoId)
                sectorStartList.Add(punto.puntoId)
            End If

            ' Type 2 marks pit-in and type 3 pit-out; if several points share a type, the last one
            ' listed wins.
            If punto.tipo = 2 Then
                myPitInTimeLine = punto.puntoId
            ElseIf punto.tipo = 3 Then
                myPitOutTimeLine = punto.puntoId
            End If
        Next
        sectorEndList.Add(0)

        If sectorStartList.Count = sectorEndList.Count Then
            For i = 0 To sectorStartList.Count - 1
                sectors.Add(New SectorInfo("S" & CStr(i + 1), CType(sectorStartList.ElementAt(i), String), CType(sectorEndList.ElementAt(i), String), 1000, sectorEndList.ElementAt(i) = 0, sectorStartList.ElementAt(i) = 0))
            Next
        End If


        Return New AdvTrackInformationMessage(sectors,
                                              New List(Of SectorInfo),
                                              New List(Of SectorInfo),
                                              New List(Of SpeedTrapInfo), New List(Of SectorInfo), "Perugia API Track", 3000, 3, "0", False)
    End Function

    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IHttpEndPointMessageParser.GetInitializationMessages
        ' Returns Nothing; the event and track messages come from the first page of each session.
        Return Nothing
    End Function

    ''' <summary>
    ''' Must run before Start, because every tick sends its requests through this callback.
    ''' </summary>
    Public Sub Initialize(makeRequestCallback As Func(Of BaseHttpRequest, BaseHttpResponse)) Implements IHttpEndPointMessageParser.Initialize
        _httpRequestCallback = makeRequestCallback
    End Sub

    Private Sub ResetTimer()
        ' Due time 1000 ms with period -1 schedules exactly one more tick.
        _timer.Change(_timerInterval, -1)
    End Sub

    Public Sub Start() Implements IHttpEndPointMessageParser.Start
        ' The first tick runs one interval after Start.
        _timer = New Threading.Timer(New Threading.TimerCallback(AddressOf HandleTimerCallback), Nothing, _timerInterval, -1)
        _timer.Change(_timerInterval, -1)
    End Sub

    Public Sub [Stop]() Implements IHttpEndPointMessageParser.Stop
        ' Does not dispose the timer: a tick already running finishes and re-arms it, and the
        ' following tick returns without re-arming.
        _isStopping = True
    End Sub

End Class
