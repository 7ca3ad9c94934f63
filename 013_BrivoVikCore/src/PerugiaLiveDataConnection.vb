' Turns timing pages of car crossings into an ordered stream of timing messages. A page has the
' event, race and session objects plus each entrant's list of transits. Metadata pushed in through
' the Update methods fills gaps in a page and is read under a lock. UpdateSessionContext detects a
' session change and resets all per-car state before any crossings are built. BuildMessagesCore
' then announces classes, competitors and drivers once per session context, drops already seen
' transits, and emits crossing, pit and heartbeat messages sorted by their offset from the session
' start. ProcessDatabaseStream and FastForwardToBeginningOfSession replay stored JSON payloads
' through the same path.
Imports System.Collections.Generic
Imports System.Linq
Imports BeldeVel.Core.NETStandard.Logging
Imports BrivoVik.Core.Definitions.Communication
Imports GalveZa.Core.Definitions.Communication.Messages
Imports BrivoVik.Core.Definitions.DataContainers
Imports BrivoVik.Core.Definitions.Enums
Imports LiveDataConnection.Models
Imports LiveDataConnection.Models.Enumerations
Imports Newtonsoft.Json
Imports NLog
''' <summary>
''' Parser that keeps state between pages. Per-car caches, sector lines and pit lines all belong to
''' the current session context, and are rebuilt whenever UpdateSessionContext sees a new context
''' id.
''' </summary>
<TSMessageParser("{9698691B-28B2-4A22-9EC5-5CBA23CF4C80}", "Perugia Live Data Connection", "1.0.0", False)>
Public Class PerugiaLiveDataConnection
    Implements IPerugiaMessageParser, IDatabaseReplayTSMessageParser

    Protected myFeedManager As New BaseDoubleFeedManager
    Private Shared ReadOnly logger As ExtendedLogger = CType(LogManager.GetCurrentClassLogger(GetType(ExtendedLogger)), ExtendedLogger)
    Private myCurrentSessionName As String = String.Empty
    Private myCurrentSessionContextId As String = String.Empty
    Private myEventName As String = String.Empty
    Private mySessionName As String = String.Empty
    Private mySessionStartTime As Date = Nothing
    ''' <summary>
    ''' Car numbers already announced with competitor and driver messages in this context, compared
    ''' case-insensitively.
    ''' </summary>
    Private myCompetitorNumbers As HashSet(Of String)
    ''' <summary>
    ''' Newest transit time handled per car; transits at or before it are skipped, so re-polling the
    ''' same page yields only new crossings.
    ''' </summary>
    Private myCarLastCrossing As Dictionary(Of String, Date)
    ''' <summary>
    ''' Last known in-pit flag per car. A missing entry counts as False, so the first pit flag seen
    ''' for a car yields a pit-in.
    ''' </summary>
    Private myCarPitState As Dictionary(Of String, Boolean)
    Private myTrackConfigSent As Boolean
    Private myGaraId As String = String.Empty
    Private myEventId As String = String.Empty
    Private mySessionId As String = String.Empty
    Private myPitInTimeLine As Integer
    ''' <summary>
    ''' Ids of the points flagged PuntoPrincipale, filled by GetTrackConfigFromJson; crossings at
    ''' these points become sector crossings.
    ''' </summary>
    Private mySectorsTimeLine As List(Of Integer)
    Private myKnownClasses As HashSet(Of String)
    ''' <summary>
    ''' Point ids whose Tipo is 2 (pit in, previous field) and 3 (pit out). They stay 0 until a
    ''' track config names them, and then never match ahead of the pointId = 0 branch.
    ''' </summary>
    Private myPitOutTimeLine As Integer
    Private Const _signalRBaseUri As String = "https://livedataacisport.perugiatiming.com"
    ''' <summary>
    ''' Base URI exposed through ApiBaseUri. It starts as the constant above and SetBaseUri can
    ''' replace it.
    ''' </summary>
    Private _apiBaseUri As String = _signalRBaseUri
    ''' <summary>
    ''' Guards the three latest metadata snapshots below, which other calls can replace while pages
    ''' are being parsed.
    ''' </summary>
    Private ReadOnly myMetadataLock As New Object()
    Private myLatestManifestazione As Manifestazione
    Private myLatestSessionDefinition As SessioniManifestazione
    Private myLatestEntrants As IscrittiGara

    Public Sub New()
        InitializeCollections()
    End Sub

    ''' <summary>
    ''' Reads ChampionshipId, EventId and SessionId from the extra connection data when present.
    ''' Absent keys leave the fields empty. Any exception, for example from a missing dictionary, is
    ''' logged and the parser keeps its defaults.
    ''' </summary>
    Public Sub New(options As CommunicationInterfaceOptions)
        InitializeCollections()
        If options IsNot Nothing Then
            Try
                If options.AdditionalConnectionInformation.ContainsKey("ChampionshipId") Then
                    myGaraId = options.AdditionalConnectionInformation("ChampionshipId")
                End If
                If options.AdditionalConnectionInformation.ContainsKey("EventId") Then
                    myEventId = options.AdditionalConnectionInformation("EventId")
                End If
                If options.AdditionalConnectionInformation.ContainsKey("SessionId") Then
                    mySessionId = options.AdditionalConnectionInformation("SessionId")
                End If
            Catch ex As Exception
                logger.Error(ex, "{EE717D4A-A21B-45A7-83D3-C2D03E5C0883}", "Error processing the CommunicationInterfaceOptions")
            End Try
        End If
    End Sub

    Private Sub InitializeCollections()
        myCompetitorNumbers = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        myCarLastCrossing = New Dictionary(Of String, Date)(StringComparer.OrdinalIgnoreCase)
        myCarPitState = New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        mySectorsTimeLine = New List(Of Integer)
        myKnownClasses = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        myTrackConfigSent = False
    End Sub

    Public Sub Initialize(makeRequestCallback As Func(Of BaseHttpRequest, BaseHttpResponse)) Implements IPerugiaMessageParser.Initialize
    End Sub
    ''' <summary>
    ''' Clears per-car and track state without touching myCurrentSessionContextId. The next page of
    ''' the same context therefore emits no new event or session info, but it does send the track
    ''' config again.
    ''' </summary>
    Public Sub Start() Implements IPerugiaMessageParser.Start
        myCompetitorNumbers.Clear()
        myCarLastCrossing.Clear()
        mySectorsTimeLine = New List(Of Integer)
        myCarPitState = New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        myKnownClasses.Clear()
        myTrackConfigSent = False
    End Sub

    Public Sub [Stop]() Implements IPerugiaMessageParser.Stop
    End Sub

    ''' <summary>
    ''' A blank value restores the default base URI. Otherwise all trailing slashes are trimmed, so
    ''' a value ending in "//" is stored without them.
    ''' </summary>
    Public Sub SetBaseUri(baseUri As String) Implements IPerugiaMessageParser.SetBaseUri
        If String.IsNullOrWhiteSpace(baseUri) Then
            _apiBaseUri = _signalRBaseUri
        Else
            _apiBaseUri = baseUri.TrimEnd("/"c)
        End If
    End Sub

    ''' <summary>
    ''' Blank arguments are ignored, so each identifier keeps its previous value rather than being
    ''' cleared.
    ''' </summary>
    Public Sub UpdateIdentifiers(eventId As String, championshipId As String, sessionId As String) Implements IPerugiaMessageParser.UpdateIdentifiers
        If Not String.IsNullOrWhiteSpace(eventId) Then
            myEventId = eventId
        End If
        If Not String.IsNullOrWhiteSpace(championshipId) Then
            myGaraId = championshipId
        End If
        If Not String.IsNullOrWhiteSpace(sessionId) Then
            mySessionId = sessionId
        End If
    End Sub

    ''' <summary>
    ''' Stores the snapshot, then takes the first session whose state is InCorso. That session's
    ''' race and session ids overwrite the stored ones. Returns True only when a live session was
    ''' found and both ids are non-blank.
    ''' </summary>
    Public Function ProcessSessionData(sessionData As SessioniManifestazione) As Boolean Implements IPerugiaMessageParser.ProcessSessionData
        If sessionData Is Nothing OrElse sessionData.SessioniGara Is Nothing Then
            Return False
        End If
        UpdateSessionDefinitionSnapshot(sessionData)
        Dim isLiveSession As Boolean = False
        Dim currentSession As Sessione = Nothing
        Dim gara As Gara = Nothing
        Dim manifestazione As Manifestazione = sessionData.Manifestazione
        ' A session list without its own event falls back to the last event pushed through
        ' UpdateManifestazioneDetails.
        If manifestazione Is Nothing Then
            SyncLock myMetadataLock
                manifestazione = myLatestManifestazione
            End SyncLock
        End If
        For Each sessioneGara As SessioneGara In sessionData.SessioniGara
            Dim sessione As Sessione = sessioneGara?.Sessione
            If sessione IsNot Nothing AndAlso sessione.Stato = TipoStatoSessioneEnum.InCorso Then
                isLiveSession = True
                currentSession = sessione
                myGaraId = sessione.GaraId.ToString()
                mySessionId = sessione.SessioneId
                ' Reading Gara is guarded so a failing getter only drops the race description and
                ' leaves the live session usable.
                Try
                    gara = sessioneGara.Gara
                Catch
                    gara = Nothing
                End Try
                Exit For
            End If
        Next

        If isLiveSession AndAlso currentSession IsNot Nothing Then
            ' Build header messages just to capture track layout ahead of possible live stream connection
            Dim sessionMessages = UpdateSessionContext(manifestazione, gara, currentSession, DateTime.Now)
            ' Context messages are raised right away through SendTimingMessagesEvent, not
            ' returned. A later page of the same context then emits no duplicate event or session
            ' info.
            If sessionMessages.Count > 0 Then
                EmitMessages(sessionMessages)
            End If
        End If

        Return isLiveSession AndAlso Not String.IsNullOrWhiteSpace(myGaraId) AndAlso Not String.IsNullOrWhiteSpace(mySessionId)
    End Function

    Public Sub UpdateSessionDefinitionSnapshot(sessionData As SessioniManifestazione) Implements IPerugiaMessageParser.UpdateSessionDefinitionSnapshot
        If sessionData Is Nothing Then
            Return
        End If
        SyncLock myMetadataLock
            myLatestSessionDefinition = sessionData
        End SyncLock
    End Sub

    Public Sub UpdateManifestazioneDetails(manifestazione As Manifestazione) Implements IPerugiaMessageParser.UpdateManifestazioneDetails
        If manifestazione Is Nothing Then
            Return
        End If
        SyncLock myMetadataLock
            myLatestManifestazione = manifestazione
        End SyncLock
    End Sub

    Public Sub UpdateEntrants(entrants As IscrittiGara) Implements IPerugiaMessageParser.UpdateEntrants
        If entrants Is Nothing Then
            Return
        End If
        SyncLock myMetadataLock
            myLatestEntrants = entrants
        End SyncLock
    End Sub

    ''' <summary>
    ''' The raw response text always comes first, so the original payload stays next to the messages
    ''' parsed from it. A null page yields an empty list with no raw text.
    ''' </summary>
    Public Function BuildMessages(resultsPage As TransitiSessione, responseString As String, messageTime As Date) As List(Of BaseTimingMessage) Implements IPerugiaMessageParser.BuildMessages
        Dim retMessages As New List(Of BaseTimingMessage)
        If resultsPage Is Nothing Then
            Return retMessages
        End If
        retMessages.Add(New RawTextMessage(messageTime, responseString))
        retMessages.AddRange(BuildMessagesCore(resultsPage, messageTime))
        Return retMessages
    End Function

    Public Sub EmitMessages(messages As IEnumerable(Of BaseTimingMessage)) Implements IPerugiaMessageParser.EmitMessages
        ' The sequence is turned into an array before the event is raised, so handlers get a fixed
        ' snapshot.
        RaiseEvent SendTimingMessagesEvent(Me, New Core.Definitions.Communication.SendTimingMessagesEventArgs(messages.ToArray))
    End Sub

    Public Sub NotifyError(message As String) Implements IPerugiaMessageParser.NotifyError
        RaiseEvent ErrorReceivedFromPerugiaServer(Me, New ErrorReceivedFromHttpEndPointEventArgs(message))
    End Sub

    Public ReadOnly Property CurrentChampionshipId As String Implements IPerugiaMessageParser.CurrentChampionshipId
        Get
            Return myGaraId
        End Get
    End Property

    Public ReadOnly Property CurrentSessionId As String Implements IPerugiaMessageParser.CurrentSessionId
        Get
            Return mySessionId
        End Get
    End Property

    Public ReadOnly Property CurrentEventId As String Implements IPerugiaMessageParser.CurrentEventId
        Get
            Return myEventId
        End Get
    End Property

    Public ReadOnly Property ApiBaseUri As String Implements IPerugiaMessageParser.ApiBaseUri
        Get
            Return _apiBaseUri
        End Get
    End Property

    ''' <summary>
    ''' Output order is: session context messages, class, competitor and driver announcements, then
    ''' crossing and pit events sorted by offset, then one closing heartbeat. Announcements thus
    ''' always come before the crossings that refer to them.
    ''' </summary>
    Private Function BuildMessagesCore(resultsPage As TransitiSessione, messageTime As Date) As List(Of BaseTimingMessage)
        Dim retMessages As New List(Of BaseTimingMessage)
        If resultsPage Is Nothing Then
            Return retMessages
        End If
        Dim sessionEvents As New List(Of KeyValuePair(Of Double, BaseTimingMessage))
        Dim manifestazione As Manifestazione = resultsPage.Manifestazione
        Dim gara As Gara = resultsPage.Gara
        Dim sessione As Sessione = resultsPage.Sessione
        Dim transiti As IEnumerable(Of TransitiIscritto) = resultsPage.Transiti
        Dim metadataManifestazione As Manifestazione = Nothing
        Dim sessionDefinition As SessioniManifestazione = Nothing
        Dim entrants As IscrittiGara = Nothing
        ' The three snapshots are copied to locals under the lock, and the rest of the method
        ' reads only the copies.
        SyncLock myMetadataLock
            metadataManifestazione = myLatestManifestazione
            sessionDefinition = myLatestSessionDefinition
            entrants = myLatestEntrants
        End SyncLock
        If manifestazione Is Nothing Then
            manifestazione = metadataManifestazione
        End If

        ' When the page lacks the race or session, both are looked up in the stored session list
        ' using the current race and session ids.
        If gara Is Nothing OrElse sessione Is Nothing Then
            If sessionDefinition IsNot Nothing Then
                Dim sessionEntry = GetSessionEntryFromSnapshot(sessionDefinition, myGaraId, mySessionId)
                If sessionEntry IsNot Nothing Then
                    sessione = sessionEntry.Sessione
                    gara = sessionEntry.Gara
                End If
            End If
        End If

        ' Without a session there is no context to tie crossings to, so nothing is produced, not
        ' even context messages.
        If sessione Is Nothing Then
            Return retMessages

        End If
        If transiti Is Nothing Then
            transiti = Enumerable.Empty(Of TransitiIscritto)
        End If
        Dim sessionContextMessages = UpdateSessionContext(manifestazione, gara, sessione, messageTime)
        If sessionContextMessages.Count > 0 Then
            retMessages.AddRange(sessionContextMessages)
        End If

        ' Tracks the largest offset among accepted transits; it stays -1 when none are accepted.
        Dim maxMessageOffset As Double = -1

        For Each transitoIscritto As TransitiIscritto In transiti
            If transitoIscritto Is Nothing Then
                Continue For
            End If
            Dim iscritto As Iscritto = transitoIscritto.Iscritto
            If iscritto Is Nothing Then
                Continue For
            End If
            Dim numero As String = iscritto.Numero
            If String.IsNullOrWhiteSpace(numero) Then
                Continue For
            End If
            Dim pilotiCollection As IEnumerable(Of Pilota) = TryCast(SafeGetObject(Function() iscritto.Piloti), IEnumerable(Of Pilota))
            ' Announces the car on its first appearance and may reload the driver collection from
            ' iscritto.Piloti.
            pilotiCollection = EnsureCompetitorAndDrivers(iscritto, pilotiCollection, retMessages)

            ' Create dictionary of DriverID to DriverName.. 
            Dim driverNameDictionary As New Dictionary(Of Integer, String)
            ' Maps each numeric, non-zero PilotaId to its name. Duplicate ids keep the last name,
            ' and ids that fail to parse are skipped.
            If pilotiCollection IsNot Nothing Then
                For Each pilota As Pilota In pilotiCollection
                    If pilota Is Nothing Then
                        Continue For
                    End If
                    Dim nominativo As String = pilota.Nominativo
                    If String.IsNullOrWhiteSpace(nominativo) Then
                        Continue For
                    End If
                    Dim idObject = SafeGetObject(Function() pilota.PilotaId)
                    If idObject IsNot Nothing Then
                        Dim driverId As Integer
                        If Integer.TryParse(idObject.ToString(), driverId) Then
                            If driverId <> 0 Then
                                driverNameDictionary(driverId) = nominativo
                            End If
                        End If
                    End If
                Next
            End If

            Dim transitiCollection As IEnumerable(Of Transito) = TryCast(SafeGetObject(Function() transitoIscritto.Transiti), IEnumerable(Of Transito))
            If transitiCollection Is Nothing Then
                Continue For
            End If

            For Each transito As Transito In transitiCollection
                If transito Is Nothing Then
                    Continue For
                End If
                ' A missing or unparseable Orario gives the default Date, which is skipped below.
                Dim transitDate As Date = GetDateFromObject(SafeGetObject(Function() transito.Orario))
                If transitDate = Nothing Then
                    Continue For
                End If
                ' Transits older than the session start are dropped, but only when a start time is
                ' known.
                If mySessionStartTime <> Nothing AndAlso transitDate < mySessionStartTime Then
                    Continue For
                End If
                If myCarLastCrossing.ContainsKey(numero) AndAlso transitDate <= myCarLastCrossing(numero) Then
                    Continue For
                End If
                ' Seconds since midnight and seconds since session start. Example: a transit at
                ' 14:30:05.250 with the session starting at 14:00:00 gives timeInsideDay 52205.25
                ' and messageOffset 1805.25.
                Dim startOfDay As New Date(transitDate.Year, transitDate.Month, transitDate.Day)
                Dim timeInsideDay As Double = (transitDate - startOfDay).TotalMilliseconds / 1000
                Dim messageOffset As Double = (transitDate - mySessionStartTime).TotalMilliseconds / 1000
                If messageOffset > maxMessageOffset Then
                    maxMessageOffset = messageOffset
                End If

                ' Resolve driver name from DriverID
                Dim driverId As Integer = SafeGetInteger(Function() transito.PilotaId)
                Dim driverName As String = Nothing
                If driverId <> 0 Then
                    driverNameDictionary.TryGetValue(driverId, driverName)
                End If

                If Not String.IsNullOrWhiteSpace(driverName) Then
                    ' A driver message is queued at the same offset as the crossing, so after the
                    ' stable sort it comes just before that crossing's messages.
                    sessionEvents.Add(New KeyValuePair(Of Double, BaseTimingMessage)(messageOffset, New DriverMessage("", driverName, numero, True)))
                End If

                Dim isPitEntry As Boolean = SafeGetBoolean(Function() transito.Box)
                Dim pointId As Integer = SafeGetInteger(Function() transito.PuntoId)
                Dim previousPitState As Boolean = False
                myCarPitState.TryGetValue(numero, previousPitState)
                Dim pitEventEmitted As Boolean = False
                ' Branches are tested in order: sector point, then point 0 (the line that also
                ' yields a BasicTimeCrossingMessage), then pit-in line, then pit-out line. A pit
                ' line id that is also a sector point is handled as a sector crossing.
                Dim newPitState As Boolean = isPitEntry
                ' Each branch adds a heartbeat at the crossing's offset ahead of its crossing or
                ' pit message.
                If mySectorsTimeLine.Contains(pointId) Then
                    sessionEvents.Add(New KeyValuePair(Of Double, BaseTimingMessage)(messageOffset, New HeartbeatMessage(eTrackStatus.Green, -1, -1, messageOffset, -1)))
                    sessionEvents.Add(New KeyValuePair(Of Double, BaseTimingMessage)(messageOffset, New AdvSectorTimeLineCrossing(numero, CStr(pointId), timeInsideDay, -1, False, messageOffset, False)))
                ElseIf pointId = 0 Then
                    sessionEvents.Add(New KeyValuePair(Of Double, BaseTimingMessage)(messageOffset, New HeartbeatMessage(eTrackStatus.Green, -1, -1, messageOffset, -1)))
                    sessionEvents.Add(New KeyValuePair(Of Double, BaseTimingMessage)(messageOffset, New AdvSectorTimeLineCrossing(numero, "0", timeInsideDay, -1, True, messageOffset, False)))
                    sessionEvents.Add(New KeyValuePair(Of Double, BaseTimingMessage)(messageOffset, New BasicTimeCrossingMessage(numero, Double.MaxValue, messageOffset, isPitEntry, False)))
                    newPitState = isPitEntry
                ElseIf pointId = myPitInTimeLine Then
                    sessionEvents.Add(New KeyValuePair(Of Double, BaseTimingMessage)(messageOffset, New HeartbeatMessage(eTrackStatus.Green, -1, -1, messageOffset, -1)))
                    sessionEvents.Add(New KeyValuePair(Of Double, BaseTimingMessage)(messageOffset, New PitInMessage(numero, messageOffset, timeInsideDay)))
                    pitEventEmitted = True
                    newPitState = True
                ElseIf pointId = myPitOutTimeLine Then
                    sessionEvents.Add(New KeyValuePair(Of Double, BaseTimingMessage)(messageOffset, New HeartbeatMessage(eTrackStatus.Green, -1, -1, messageOffset, -1)))
                    sessionEvents.Add(New KeyValuePair(Of Double, BaseTimingMessage)(messageOffset, New PitOutMessage(numero, messageOffset, -1, timeInsideDay)))
                    pitEventEmitted = True
                    newPitState = False
                Else
                    newPitState = isPitEntry
                End If
                ' Without an explicit pit line crossing, a change in the Box flag still yields a
                ' pit message. Example: previous state False and Box True at the 0 line gives a
                ' PitInMessage after the lap crossing; a later transit with Box False gives a
                ' PitOutMessage.
                If Not pitEventEmitted Then
                    If Not previousPitState AndAlso newPitState Then
                        sessionEvents.Add(New KeyValuePair(Of Double, BaseTimingMessage)(messageOffset, New HeartbeatMessage(eTrackStatus.Green, -1, -1, messageOffset, -1)))
                        sessionEvents.Add(New KeyValuePair(Of Double, BaseTimingMessage)(messageOffset, New PitInMessage(numero, messageOffset, timeInsideDay)))
                        pitEventEmitted = True
                    ElseIf previousPitState AndAlso Not newPitState Then
                        sessionEvents.Add(New KeyValuePair(Of Double, BaseTimingMessage)(messageOffset, New HeartbeatMessage(eTrackStatus.Green, -1, -1, messageOffset, -1)))
                        sessionEvents.Add(New KeyValuePair(Of Double, BaseTimingMessage)(messageOffset, New PitOutMessage(numero, messageOffset, -1, timeInsideDay)))
                        pitEventEmitted = True
                    End If
                End If
                ' State is stored after each transit, so later transits of the same car in this
                ' page compare against it.
                myCarPitState(numero) = newPitState
                myCarLastCrossing(numero) = transitDate
            Next

        Next
        ' Runs after the transit loop, so entrants without crossings are still announced; cars
        ' already announced above are skipped.
        EnsureEntrantCompetitors(entrants, retMessages)

        sessionEvents = sessionEvents.OrderBy(Function(x) x.Key).ToList() ' Sort events by offset, keeping equal offsets in order
        ' The heartbeat at the newest offset is placed after the sorted crossing events.
        retMessages.AddRange(sessionEvents.Select(Function(kvp) kvp.Value))

        ' Only added when at least one accepted transit lies after the session start; an offset of
        ' exactly 0 adds none.
        If maxMessageOffset > 0 Then
            retMessages.Add(New HeartbeatMessage(eTrackStatus.Green, -1, -1, maxMessageOffset, -1))
        End If

        Return retMessages
    End Function

    ''' <summary>
    ''' Builds the event name from the event and race descriptions joined by a space, and a context
    ''' id that tells whether the session changed. A change resets all per-car and track state and
    ''' emits EventMessage and SessionInfoMessage. The track config is added whenever it has not yet
    ''' been sent in this context.
    ''' </summary>
    Private Function UpdateSessionContext(manifestazione As Manifestazione, gara As Gara, sessione As Sessione, messageTime As Date) As List(Of BaseTimingMessage)
        Dim retMessages As New List(Of BaseTimingMessage)
        Dim eventNameParts As New List(Of String)

        If manifestazione IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(manifestazione.Descrizione) Then
            eventNameParts.Add(manifestazione.Descrizione)
        End If
        If gara IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(gara.Descrizione) Then
            eventNameParts.Add(gara.Descrizione)
        End If

        Dim eventName As String = String.Join(" ", eventNameParts).Trim()
        Dim sessionName As String = If(sessione Is Nothing OrElse sessione.Descrizione Is Nothing, String.Empty, sessione.Descrizione)
        Dim sessionIdentity As String = (eventName & " " & sessionName).Trim()

        Dim sessionContextId As String
        ' Context id precedence: the stored ids (race "12", session "345" give "12/345"), then the
        ' ids on the session object, then the text event and session name.
        If Not String.IsNullOrWhiteSpace(mySessionId) Then
            sessionContextId = If(String.IsNullOrWhiteSpace(myGaraId), mySessionId, myGaraId & "/" & mySessionId)
        ElseIf sessione IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(sessione.SessioneId) Then
            Dim championshipKey As String = SafeGetObject(Function() sessione.GaraId)?.ToString()
            sessionContextId = If(String.IsNullOrWhiteSpace(championshipKey), sessione.SessioneId, championshipKey & "/" & sessione.SessioneId)
        Else
            sessionContextId = sessionIdentity
        End If

        Dim sessionGaraId As String = SafeGetObject(Function() sessione.GaraId)?.ToString()
        ' The start time is only taken from a session of the same race as the stored race id, or
        ' when either id is unknown.
        Dim shouldCaptureStartTime As Boolean = String.IsNullOrWhiteSpace(myGaraId) OrElse
                                                 String.IsNullOrWhiteSpace(sessionGaraId) OrElse
                                                 String.Equals(sessionGaraId, myGaraId, StringComparison.OrdinalIgnoreCase)

        If Not String.Equals(myCurrentSessionContextId, sessionContextId, StringComparison.OrdinalIgnoreCase) Then
            myCompetitorNumbers.Clear()
            myCarLastCrossing.Clear()
            myCarPitState.Clear()
            mySectorsTimeLine = New List(Of Integer)
            myKnownClasses.Clear()
            myTrackConfigSent = False

            myCurrentSessionContextId = sessionContextId
            myCurrentSessionName = sessionIdentity
            myEventName = eventName
            mySessionName = sessionName
            If shouldCaptureStartTime Then
                mySessionStartTime = ExtractSessionStart(sessione)
            End If

            retMessages.Add(New EventMessage(eventName, messageTime))

            ' Any session name containing "race" in any case is a Race; every other name,
            ' including an empty one, is a Qualify.
            Dim sessionTypeValue = If(String.IsNullOrEmpty(sessionName), eSessionType.Qualify, If(sessionName.ToLowerInvariant().Contains("race"), eSessionType.Race, eSessionType.Qualify))

            retMessages.Add(New SessionInfoMessage(eventName & sessionName, sessionName, sessionTypeValue, Me, messageTime))
        ElseIf shouldCaptureStartTime Then
            Dim refreshedSessionStart As Date = ExtractSessionStart(sessione)
            If refreshedSessionStart <> Nothing AndAlso mySessionStartTime <> refreshedSessionStart Then
                mySessionStartTime = refreshedSessionStart
            End If
        End If

        ' GetTrackConfigFromJson returns a message even with no points, so this sends once per
        ' context after the reset.
        If Not myTrackConfigSent Then
            Dim trackConfigMessage = GetTrackConfigFromJson(manifestazione)
            If trackConfigMessage IsNot Nothing Then
                retMessages.Add(trackConfigMessage)
                myTrackConfigSent = True
            End If
        End If

        Return retMessages
    End Function


    ''' <summary>
    ''' Matches the session id case-insensitively. When a race id is given, the session's GaraId
    ''' text must also equal it under "="; a blank race id accepts any race. Returns Nothing for a
    ''' missing list or a blank session id.
    ''' </summary>
    Private Function GetSessionEntryFromSnapshot(snapshot As SessioniManifestazione, garaId As String, sessionId As String) As SessioneGara
        If snapshot Is Nothing OrElse snapshot.SessioniGara Is Nothing OrElse String.IsNullOrWhiteSpace(sessionId) Then
            Return Nothing
        End If
        Return snapshot.SessioniGara.FirstOrDefault(Function(s)
                                                        If s Is Nothing OrElse s.Sessione Is Nothing OrElse Not String.Equals(s.Sessione.SessioneId, sessionId, StringComparison.OrdinalIgnoreCase) Then
                                                            Return False
                                                        End If
                                                        If Not String.IsNullOrWhiteSpace(garaId) Then
                                                            Return SafeGetObject(Function() s.Sessione.GaraId)?.ToString() = garaId
                                                        End If
                                                        Return True
                                                    End Function)
    End Function

    ''' <summary>
    ''' Announces a car once per context: a class message the first time its class name is seen, a
    ''' competitor message, and one driver message per named driver. Returns the driver collection,
    ''' loading it from the entrant when the caller passed Nothing.
    ''' </summary>
    Private Function EnsureCompetitorAndDrivers(iscritto As Iscritto, pilotiCollection As IEnumerable(Of Pilota), retMessages As List(Of BaseTimingMessage)) As IEnumerable(Of Pilota)
        If iscritto Is Nothing Then
            Return pilotiCollection
        End If
        Dim numero As String = iscritto.Numero
        If String.IsNullOrWhiteSpace(numero) Then
            Return pilotiCollection
        End If
        If pilotiCollection Is Nothing Then
            pilotiCollection = TryCast(SafeGetObject(Function() iscritto.Piloti), IEnumerable(Of Pilota))
        End If
        If myCompetitorNumbers.Contains(numero) Then
            Return pilotiCollection
        End If
        ' The class name comes from a Classe object's description or from a non-blank string;
        ' anything else stays "Unknown", which is then announced like any other class.
        Dim classDescription As String = "Unknown"
        Dim championshipId As String = String.Empty
        Dim classObj = SafeGetObject(Function() iscritto.Classe)
        If TypeOf classObj Is Classe Then
            Dim classeInfo As Classe = DirectCast(classObj, Classe)
            If classeInfo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(classeInfo.Descrizione) Then
                classDescription = classeInfo.Descrizione
            End If
            Dim garaObj = SafeGetObject(Function() classeInfo.ClasseId)
            If garaObj IsNot Nothing Then
                championshipId = garaObj.ToString()
            End If
        ElseIf TypeOf classObj Is String Then
            Dim classString As String = CStr(classObj)
            If Not String.IsNullOrWhiteSpace(classString) Then
                classDescription = classString
            End If
        End If

        Dim teamName As String = iscritto.Team
        Dim carManufacturer As String = iscritto.Mezzo
        If Not myKnownClasses.Contains(classDescription) Then
            Dim classMessage As New ClassInformationMessage(classDescription, classDescription)
            retMessages.Add(classMessage)
            myKnownClasses.Add(classDescription)
        End If
        retMessages.Add(New CompetitorMessage(numero, numero, 1, 0, classDescription, teamName, carManufacturer))

        ' Create any drivers

        If pilotiCollection IsNot Nothing Then
            For Each pilota As Pilota In pilotiCollection
                If pilota Is Nothing Then
                    Continue For
                End If
                Dim nominativo As String = pilota.Nominativo
                If String.IsNullOrWhiteSpace(nominativo) Then
                    Continue For
                End If
                retMessages.Add(New DriverMessage("", nominativo, numero, False))
            Next
        End If

        ' The number is recorded only after all messages are added, so a repeat call for the same
        ' car returns early.
        myCompetitorNumbers.Add(numero)
        Return pilotiCollection
    End Function

    Private Sub EnsureEntrantCompetitors(entrants As IscrittiGara, retMessages As List(Of BaseTimingMessage))
        If entrants Is Nothing Then
            Return
        End If
        ' A failing or non-list Iscritti getter is treated as no entrants.
        Dim iscritti As IEnumerable(Of Iscritto) = TryCast(SafeGetObject(Function() entrants.Iscritti), IEnumerable(Of Iscritto))
        If iscritti Is Nothing Then
            Return
        End If
        For Each iscritto As Iscritto In iscritti
            EnsureCompetitorAndDrivers(iscritto, Nothing, retMessages)
        Next
    End Sub

    ''' <summary>
    ''' Builds sector definitions from the event's points and records sector and pit line ids in the
    ''' instance fields. The list of starting points is seeded with 0 and the list of end points
    ''' gets a closing 0, so both always have the same length. Example: principal points 10 and 20
    ''' give S1 "0"→"10", S2 "10"→"20", S3 "20"→"0".
    ''' </summary>
    Private Function GetTrackConfigFromJson(manifestazione As Manifestazione) As AdvTrackInformationMessage
        Dim retSectorList As New List(Of SectorInfo)
        Dim trackCoordinates As New List(Of Integer)
        Dim trackTimings As New List(Of Integer)
        trackCoordinates.Add(0)
        Dim puntiManifestazioneList As IEnumerable(Of PuntoManifestazione) = Nothing
        If manifestazione IsNot Nothing Then
            puntiManifestazioneList = TryCast(SafeGetObject(Function() manifestazione.PuntiManifestazione), IEnumerable(Of PuntoManifestazione))
        End If
        If puntiManifestazioneList IsNot Nothing Then
            For Each puntoManifestazione As PuntoManifestazione In puntiManifestazioneList
                If puntoManifestazione Is Nothing Then
                    Continue For
                End If
                Dim pointIdObj = SafeGetObject(Function() puntoManifestazione.PuntoId)
                Dim pointId As Integer
                If pointIdObj IsNot Nothing AndAlso Integer.TryParse(pointIdObj.ToString(), pointId) Then
                    If SafeGetBoolean(Function() puntoManifestazione.PuntoPrincipale) Then
                        ' Appends without clearing. The caller relies on the reset in
                        ' UpdateSessionContext or Start to avoid duplicate ids.
                        mySectorsTimeLine.Add(pointId)
                        trackTimings.Add(pointId)
                        trackCoordinates.Add(pointId)
                    End If
                    Dim pointType As Integer = SafeGetInteger(Function() puntoManifestazione.Tipo)
                    If pointType = 2 Then
                        myPitInTimeLine = pointId
                    ElseIf pointType = 3 Then
                        myPitOutTimeLine = pointId
                    End If
                End If
            Next
        End If
        trackTimings.Add(0)

        If trackCoordinates.Count = trackTimings.Count Then
            For i = 0 To trackCoordinates.Count - 1
                retSectorList.Add(New SectorInfo("S" & i + 1, CStr(trackCoordinates.ElementAt(i)), CStr(trackTimings.ElementAt(i)), 1000, trackTimings.ElementAt(i) = 0, trackCoordinates.ElementAt(i) = 0))
            Next
        End If
        Return New AdvTrackInformationMessage(retSectorList, New List(Of SectorInfo), New List(Of SectorInfo), New List(Of SpeedTrapInfo), New List(Of SectorInfo), Guid.NewGuid.ToString, 3000, 3, "0", False)
    End Function

    ''' <summary>
    ''' Prefers OrarioStart and falls back to Orario; the default Date means no usable start was
    ''' found.
    ''' </summary>
    Private Function ExtractSessionStart(sessione As Sessione) As Date
        If sessione Is Nothing Then
            Return Nothing
        End If
        Dim orarioStart As Date = GetDateFromObject(SafeGetObject(Function() sessione.OrarioStart))
        If orarioStart <> Nothing Then
            Return orarioStart
        End If
        Dim orario As Date = GetDateFromObject(SafeGetObject(Function() sessione.Orario))
        Return orario
    End Function

    ''' <summary>
    ''' Any exception from the getter, including a null reference in the property chain, becomes
    ''' Nothing.
    ''' </summary>
    Private Shared Function SafeGetObject(getter As Func(Of Object)) As Object
        Try
            Return getter.Invoke()
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Enums convert to their underlying value. Other values must parse as a whole integer, so
    ''' "12.5", Nothing or a failing getter give 0.
    ''' </summary>
    Private Shared Function SafeGetInteger(getter As Func(Of Object)) As Integer
        Dim value As Object = SafeGetObject(getter)

        If value Is Nothing Then
            Return 0
        End If

        If value.GetType().IsEnum Then
            Return Convert.ToInt32(value)
        End If

        Dim parsed As Integer
        If Integer.TryParse(value.ToString(), parsed) Then
            Return parsed
        End If

        Return 0
    End Function
    ''' <summary>
    ''' True only for a Boolean True or text that Boolean.TryParse accepts as true, such as "True"
    ''' in any case; everything else is False.
    ''' </summary>
    Private Shared Function SafeGetBoolean(getter As Func(Of Object)) As Boolean
        Dim value As Object = SafeGetObject(getter)

        If TypeOf value Is Boolean Then
            Return CBool(value)
        End If

        If value Is Nothing Then
            Return False
        End If

        Dim parsed As Boolean
        If Boolean.TryParse(value.ToString(), parsed) Then
            Return parsed
        End If

        Return False
    End Function

    ''' <summary>
    ''' Accepts a Date or a non-blank string that Date.TryParse reads under the current culture; any
    ''' other type gives the default Date.
    ''' </summary>
    Private Shared Function GetDateFromObject(value As Object) As Date
        If value Is Nothing Then
            Return Nothing
        End If

        If TypeOf value Is Date Then
            Return CDate(value)
        End If

        Dim asString As String = TryCast(value, String)
        Dim parsedDate As Date
        If Not String.IsNullOrWhiteSpace(asString) AndAlso Date.TryParse(asString, parsedDate) Then
            Return parsedDate
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Replays one stored JSON payload through BuildMessages, stamped with the current UTC time.
    ''' Payloads that deserialize to Nothing, or that throw, come back as a single raw text message
    ''' with the socket id; a page that yields no messages gives an empty array.
    ''' </summary>
    Public Function ProcessDatabaseStream(streamData As String, socketID As String) As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.ProcessDatabaseStream
        If String.IsNullOrWhiteSpace(streamData) Then
            Return {}
        End If
        Dim stampTime As DateTime = DateTime.UtcNow
        Try
            Dim parsedHeader As TransitiSessione = Newtonsoft.Json.JsonConvert.DeserializeObject(Of TransitiSessione)(streamData)
            If parsedHeader Is Nothing Then
                Return New BaseTimingMessage() {New RawTextMessage(stampTime, streamData, socketID)}
            End If
            Dim retMessages As List(Of BaseTimingMessage) = BuildMessages(parsedHeader, streamData, stampTime)
            If retMessages Is Nothing OrElse retMessages.Count = 0 Then
                Return {}
            End If
            Return retMessages.ToArray
        Catch ex As Exception
            logger.Error(ex, "{4AE3C9CB-73A2-46F7-AF88-4D1800795BF1}", "Error processing Perugia database replay payload.")
            Return New BaseTimingMessage() {New RawTextMessage(stampTime, streamData, socketID)}
        End Try
    End Function

    ''' <summary>
    ''' Returns the index of the first crossing message (basic, sector or speed trap), or the list
    ''' length when none exists. Example: Event, SessionInfo, TrackInfo, Competitor, Heartbeat,
    ''' AdvSectorTimeLineCrossing gives 5. Heartbeats do not count as crossings. Any exception
    ''' returns the index reached so far.
    ''' </summary>
    Public Function FastForwardToBeginningOfSession(completeMessageList As List(Of BaseTimingMessage)) As Integer Implements IDatabaseReplayTSMessageParser.FastForwardToBeginningOfSession
        Dim retVal As Integer = 0
        Try
            While retVal < completeMessageList.Count AndAlso
                Not (TypeOf completeMessageList(retVal) Is BasicTimeCrossingMessage Or
                TypeOf completeMessageList(retVal) Is AdvSectorTimeLineCrossing Or
                TypeOf completeMessageList(retVal) Is SpeedTrapCrossingMessage)
                retVal += 1
            End While
        Catch ex As Exception
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty array.
    ''' </summary>
    Public Function GetInitializationMessages() As BaseTimingMessage() Implements IDatabaseReplayTSMessageParser.GetInitializationMessages
        Return Nothing
    End Function

    Public Event ErrorReceivedFromPerugiaServer As ErrorReceivedFromHttpEndPointServerHandler Implements IPerugiaMessageParser.ErrorReceivedFromPerugiaServer

    Public Event SendTimingMessagesEvent As EventHandler(Of SendTimingMessagesEventArgs) Implements IPerugiaMessageParser.SendTimingMessagesEvent
End Class
