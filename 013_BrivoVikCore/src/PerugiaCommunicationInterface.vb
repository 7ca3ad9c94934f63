' Bridges a live-timing web API to a timing-and-scoring receiver. It polls over HTTP on a one-shot
' timer and then listens on a SignalR hub for real-time updates. Each timer pass fetches a token,
' event details, entrants and the session schedule and hands them to the parser. When SignalR is
' down or the active session has changed, the pass also reloads every passing and (re)subscribes
' to the hub group. Hub handlers turn single passings, standings rows and live session states into
' timing messages, and several of them ask for an immediate new pass. Timer and hub callbacks run
' on different threads, so snapshots, lap counts and live state each sit behind their own lock;
' StartInterface must run before anything flows and StopInterface tears everything down.
Imports System.Collections.ObjectModel
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.Tasks
Imports BeldeVel.Core.NETStandard.Communication
Imports BrivoVik.Core.Definitions.Communication
Imports BrivoVik.Core.Definitions.Enums
Imports LiveDataConnection
Imports LiveDataConnection.Factories
Imports LiveDataConnection.Models
Imports LiveDataConnection.Interfaces
Imports LiveDataConnection.Models.Enumerations
Imports BeldeVel.Core.Logging
Imports Newtonsoft.Json.Linq
Imports NLog
''' <summary>
''' Callers construct it, call StartInterface, watch ConnectionStatusChanged and call StopInterface.
''' Timing output does not return through this class; it leaves through the parser's events into the
''' receiver's queue.
''' </summary>
Public Class PerugiaCommunicationInterface
    Implements ICommunicationInterface

    ''' <summary>
    ''' Shared by all instances and cast to ExtendedLogger. Each call here passes a braced
    ''' identifier string ahead of the message text.
    ''' </summary>
    Private Shared ReadOnly logger As BeldeVel.Core.NETStandard.Logging.ExtendedLogger =
        DirectCast(NLog.LogManager.GetCurrentClassLogger(GetType(BeldeVel.Core.NETStandard.Logging.ExtendedLogger)), BeldeVel.Core.NETStandard.Logging.ExtendedLogger)

#Region "Member Variables"
    ''' <summary>
    ''' Queue target for every batch the parser raises through SendTimingMessagesEvent.
    ''' </summary>
    Private ReadOnly _tAndSMessageReceiver As ITandSMessageRecevier
    ''' <summary>
    ''' The parser holds the API base URI and the current championship and session ids, and it
    ''' builds and emits messages. Several methods here read its ids instead of the local fields.
    ''' </summary>
    Private ReadOnly _parser As IPerugiaMessageParser
    ''' <summary>
    ''' Trailing slashes are already stripped. It serves as the SignalR base URI when the parser has
    ''' no API base URI, and it names the host in error status items.
    ''' </summary>
    Private ReadOnly _host As String
    ''' <summary>
    ''' Created in the constructor and recreated lazily wherever it is found to be Nothing.
    ''' </summary>
    Private _webApiRequests As IWebApiRequests
    ''' <summary>
    ''' Created lazily by EnsureSignalRConnection and set back to Nothing by StopSignalRConnection,
    ''' so the next connect builds a fresh connector and attaches the handlers again.
    ''' </summary>
    Private _signalRConnector As IWebSignalRConnector
    ''' <summary>
    ''' Guards the token, the connected flag, the refresh and first-load flags, and the connector
    ''' itself.
    ''' </summary>
    Private ReadOnly _signalRLock As New Object
    ''' <summary>
    ''' Guards _timer so Change and Dispose from different threads do not interleave.
    ''' </summary>
    Private ReadOnly _timerLock As New Object
    ''' <summary>
    ''' Cached bearer token. Empty means the next pass must fetch one, and HandleApiFailure clears
    ''' it to force that.
    ''' </summary>
    Private _signalRToken As String = String.Empty
    ''' <summary>
    ''' True only after a start and a group subscription both completed within their timeouts.
    ''' </summary>
    Private _signalRConnected As Boolean = False
    ''' <summary>
    ''' Starts True so the first tick after construction does a full pass. The timer callback clears
    ''' it and RequestImmediateRefresh or failures set it again.
    ''' </summary>
    Private _signalRRefreshRequested As Boolean = True
    ''' <summary>
    ''' Stays True until a pass reaches its end. Early returns leave it set, so every tick repeats
    ''' the full pass until the session and its passings are available.
    ''' </summary>
    Private _isFirstLoad As Boolean = True
    ''' <summary>
    ''' An Integer rather than a Boolean because Interlocked.Exchange needs one. It is 1 while a
    ''' timer pass is running.
    ''' </summary>
    Private _isProcessing As Integer = 0
    ''' <summary>
    ''' Read without a lock. Once True, ResetTimer stops rescheduling and RequestImmediateRefresh
    ''' does nothing.
    ''' </summary>
    Private _isStopping As Boolean = False
    ''' <summary>
    ''' Delay in milliseconds before the next pass. The timer is one-shot and is re-armed after
    ''' every pass.
    ''' </summary>
    Private Const _timerInterval As Integer = 1000
    Private _timer As System.Threading.Timer

    ''' <summary>
    ''' Credentials and ids start empty and are filled from connection options. A key missing from
    ''' the options leaves the empty default.
    ''' </summary>
    Private _username As String = String.Empty
    Private _password As String = String.Empty
    Private _eventId As String = String.Empty
    ''' <summary>
    ''' _championshipId and _currentSessionId are rewritten by each timer pass from what the parser
    ''' resolves. The hub passings handler uses them to filter packets.
    ''' </summary>
    Private _championshipId As String = String.Empty
    Private _currentSessionId As String = String.Empty
    ''' <summary>
    ''' Guards the two snapshots below, which the timer pass writes and the hub handlers read.
    ''' </summary>
    Private ReadOnly _snapshotLock As New Object
    Private _latestSessionDefinition As SessioniManifestazione
    Private _latestEntrantsSnapshot As IscrittiGara
    Private ReadOnly _standingsLock As New Object
    ''' <summary>
    ''' Highest lap count already emitted per car number, with case-insensitive keys. Only increases
    ''' produce messages, and the dictionary is cleared on session change, start and stop.
    ''' </summary>
    Private ReadOnly _standingsLapCounts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _liveStateLock As New Object
    ''' <summary>
    ''' Lets the first live state after a reset always be emitted, whatever _lastLiveSessionState
    ''' still holds.
    ''' </summary>
    Private _liveStateInitialized As Boolean = False
    Private _lastLiveSessionState As TipoStatoSessioneLiveEnum

#End Region

#Region "Constructor"
    ''' <summary>
    ''' No network activity happens here. ParseOptions must run before the parser receives the
    ''' identifiers, or it would get the empty defaults.
    ''' </summary>
    Public Sub New(ByVal aTandSMessageReceiver As ITandSMessageRecevier,
                   ByVal aSocketConnectionInformation As BeldeVel.Core.NETStandard.Communication.SocketConnectionInformation,
                   ByVal messageParser As IPerugiaMessageParser,
                   ByVal options As CommunicationInterfaceOptions)

        _tAndSMessageReceiver = aTandSMessageReceiver
        _parser = messageParser
        _host = If(aSocketConnectionInformation.Host, String.Empty).TrimEnd("/"c)

        ParseOptions(options)
        _parser.SetBaseUri(_host)
        ' Passes the ids from the options, which may be empty, as the parser's starting
        ' identifiers.
        _parser.UpdateIdentifiers(_eventId, _championshipId, _currentSessionId)

        ' Wire up parser events
        AddHandler _parser.SendTimingMessagesEvent, AddressOf HandleSendTimingMessagesEvent
        ' Parser errors become ConnectionStatusChanged events raised by this class.
        AddHandler _parser.ErrorReceivedFromPerugiaServer, AddressOf HandleErrorReceivedFromPerugia

        ' Created up front so RetrieveAuthenticationToken and the timer pass normally find an
        ' instance ready.
        _webApiRequests = WebApiRequestsFactory.CreateWebApiRequests()
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Finds the cached entrant that a passing or standings row refers to by IscrittoId. The
    ''' snapshot is serialised to JSON on every call and its "Iscritti" array is searched for the
    ''' first object with an equal IscrittoId. For example, a crossing with IscrittoId "42" matches
    ''' the entry whose IscrittoId is 42.
    ''' </summary>
    Private Function FindMatchingEntrantNode(ByVal entrantsSnapshot As IscrittiGara, ByVal crossingToken As JObject) As JObject
        If entrantsSnapshot Is Nothing OrElse crossingToken Is Nothing Then
            Return Nothing
        End If

        Dim entrantId As Integer? = ExtractIntegerValue(crossingToken, "IscrittoId")
        ' A missing, non-numeric or zero id is treated as no id, so an entrant can never match on
        ' 0.
        If Not entrantId.HasValue OrElse entrantId.Value = 0 Then
            Return Nothing
        End If

        Dim snapshotToken As JObject
        Try
            ' A conversion failure only loses the enrichment. The caller then falls back to a
            ' minimal entrant node.
            snapshotToken = JObject.FromObject(entrantsSnapshot)
        Catch ex As Exception
            logger.Warn(ex, "{2C54F14B-6E5B-4372-9827-C54268B8AC39}",
                        "Unable to convert Perugia entrants snapshot to JSON; continuing without cached entrants.")
            Return Nothing
        End Try

        Dim entrantsArray As JArray = TryCast(snapshotToken("Iscritti"), JArray)
        ' The lookup also finds nothing when the snapshot has no "Iscritti" array or the array is
        ' empty.
        If entrantsArray Is Nothing OrElse entrantsArray.Count = 0 Then
            Return Nothing
        End If

        Dim matchedEntrant = entrantsArray.OfType(Of JObject).FirstOrDefault(
            Function(entry As JObject)
                ' Value(Of Integer?) yields Nothing for a missing or null id, so such entries
                ' never match.
                Dim candidateId As Integer? = entry.Value(Of Integer?)("IscrittoId")
                Return candidateId.HasValue AndAlso candidateId.Value = entrantId.Value
            End Function)

        ' Returns a detached copy, so the caller can place it into a new wrapper without touching
        ' the serialised snapshot.
        Return If(matchedEntrant Is Nothing, Nothing, CType(matchedEntrant.DeepClone(), JObject))
    End Function

    Private Shared Function BuildFallbackEntrantNode(ByVal crossingToken As JObject) As JObject
        If crossingToken Is Nothing Then
            Return Nothing
        End If

        Dim entrantId As Integer? = ExtractIntegerValue(crossingToken, "IscrittoId")
        If Not entrantId.HasValue OrElse entrantId.Value = 0 Then
            Return Nothing
        End If

        Dim fallbackNode As New JObject()
        fallbackNode("IscrittoId") = entrantId.Value
        Return fallbackNode
    End Function

    ''' <summary>
    ''' Builds the nested JSON shape that is read back as a TransitiSessione: {Manifestazione, Gara,
    ''' Sessione, Transiti:[{Iscritto, Transiti:[crossing]}]}. This lets one hub passing go through
    ''' the same BuildMessages path as a full session reload, as a session with one entrant and one
    ''' crossing.
    ''' </summary>
    Private Shared Function BuildTransitoWrapper(ByVal manifestazioneObj As Object,
                                                ByVal garaObj As Object,
                                                ByVal sessioneObj As Object,
                                                ByVal crossingToken As JObject,
                                                ByVal iscrittoNode As JObject) As JObject
        If crossingToken Is Nothing Then
            Return Nothing
        End If

        Dim wrapper As New JObject()

        ' Context objects that are Nothing leave their property out of the wrapper instead of
        ' writing a null.
        Dim manifestazioneToken As JToken = ConvertToToken(manifestazioneObj)
        If manifestazioneToken IsNot Nothing Then
            wrapper("Manifestazione") = manifestazioneToken
        End If

        Dim garaToken As JToken = ConvertToToken(garaObj)
        If garaToken IsNot Nothing Then
            wrapper("Gara") = garaToken
        End If

        Dim sessioneToken As JToken = ConvertToToken(sessioneObj)
        If sessioneToken IsNot Nothing Then
            wrapper("Sessione") = sessioneToken
        End If

        Dim iscrittoWrapper As New JObject()
        If iscrittoNode IsNot Nothing Then
            iscrittoWrapper("Iscritto") = iscrittoNode.DeepClone()
        Else
            ' The entrant slot is always present and is written as an explicit JSON null when no
            ' node was found.
            iscrittoWrapper("Iscritto") = JValue.CreateNull()
        End If

        Dim transitiArray As New JArray()
        ' Cloned so the caller's token is not taken into the new array.
        transitiArray.Add(crossingToken.DeepClone())
        iscrittoWrapper("Transiti") = transitiArray

        Dim iscrittiArray As New JArray()
        iscrittiArray.Add(iscrittoWrapper)
        wrapper("Transiti") = iscrittiArray

        Return wrapper
    End Function

    ''' <summary>
    ''' Serialises any object to a token through Json.NET's default serializer. Nothing maps to
    ''' Nothing so callers can skip absent parts.
    ''' </summary>
    Private Shared Function ConvertToToken(ByVal value As Object) As JToken
        If value Is Nothing Then
            Return Nothing
        End If

        Return JToken.FromObject(value)
    End Function

    ''' <summary>
    ''' Tries each name in order as a SelectToken path and returns the first value whose text parses
    ''' as an Integer. Both 7 and "7" give 7, while "abc", "3.5", null or a missing property move on
    ''' to the next name. It returns Nothing when no name yields an integer.
    ''' </summary>
    Private Shared Function ExtractIntegerValue(ByVal source As JObject, ByVal ParamArray propertyNames() As String) As Integer?
        If source Is Nothing OrElse propertyNames Is Nothing Then
            Return Nothing
        End If

        For Each candidate In propertyNames
            If String.IsNullOrWhiteSpace(candidate) Then
                Continue For
            End If

            Dim token As JToken = source.SelectToken(candidate)
            If token Is Nothing OrElse token.Type = JTokenType.Null Then
                Continue For
            End If

            Dim parsedValue As Integer
            If Integer.TryParse(token.ToString(), parsedValue) Then
                Return parsedValue
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Looks for a car number in three places in order: the row's nested "Iscritto" object, the row
    ''' itself, then the cached entrant with the row's IscrittoId. The row must not be Nothing,
    ''' because SelectToken is called on it directly.
    ''' </summary>
    Private Function ResolveCarNumberFromStandings(ByVal rowToken As JObject, ByVal entrantsSnapshot As IscrittiGara) As String
        Dim carNumber = GetCarNumberFromToken(TryCast(rowToken.SelectToken("Iscritto"), JObject))

        If String.IsNullOrWhiteSpace(carNumber) Then
            carNumber = GetCarNumberFromToken(rowToken)
        End If

        If String.IsNullOrWhiteSpace(carNumber) AndAlso entrantsSnapshot IsNot Nothing Then
            carNumber = GetCarNumberFromToken(FindMatchingEntrantNode(entrantsSnapshot, rowToken))
        End If

        Return carNumber
    End Function

    ''' <summary>
    ''' Checks the keys in the order listed and returns the first non-blank value, trimmed. For
    ''' {"Numero":" ","NumeroAuto":" 12 "} the result is "12". Nothing means no key held a usable
    ''' value.
    ''' </summary>
    Private Shared Function GetCarNumberFromToken(ByVal token As JObject) As String
        If token Is Nothing Then
            Return Nothing
        End If

        Dim candidateKeys() As String = {"Numero", "NumeroAuto", "NumeroGara", "NumeroVettura", "Pettorale"}
        For Each key In candidateKeys
            Dim value As JToken = token.SelectToken(key)
            If value IsNot Nothing AndAlso value.Type <> JTokenType.Null Then
                Dim candidate As String = value.ToString()
                If Not String.IsNullOrWhiteSpace(candidate) Then
                    Return candidate.Trim()
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Converts the hub's live session state into the track status carried by heartbeat messages.
    ''' Enum values not listed here give Unknown.
    ''' </summary>
    Private Shared Function MapLiveSessionStateToTrackStatus(ByVal stateEnum As TipoStatoSessioneLiveEnum, ByVal stateName As String) As eTrackStatus
        Select Case stateEnum
            Case TipoStatoSessioneLiveEnum.OFFLINE
                Return eTrackStatus.Offline
            Case TipoStatoSessioneLiveEnum.Live
                Return eTrackStatus.Racing
            Case TipoStatoSessioneLiveEnum.RedFlag, TipoStatoSessioneLiveEnum.SessionSuspended
                Return eTrackStatus.Scheduled
            Case TipoStatoSessioneLiveEnum.GREEN_FLAG
                Return eTrackStatus.Offline
            Case Else
                Return eTrackStatus.Unknown
        End Select
    End Function

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Copies only the keys that are present, so a missing key keeps the empty default. An
    ''' exception, such as a Nothing dictionary, is logged, and the fields already set keep their
    ''' values.
    ''' </summary>
    Private Sub ParseOptions(ByVal options As CommunicationInterfaceOptions)
        If options IsNot Nothing Then
            Try
                Dim additionalInfo As ReadOnlyDictionary(Of String, String) = options.AdditionalConnectionInformation
                If additionalInfo.ContainsKey("Username") Then _username = additionalInfo("Username")
                If additionalInfo.ContainsKey("Password") Then _password = additionalInfo("Password")
                If additionalInfo.ContainsKey("ChampionshipId") Then _championshipId = additionalInfo("ChampionshipId")
                If additionalInfo.ContainsKey("EventId") Then _eventId = additionalInfo("EventId")
                If additionalInfo.ContainsKey("SessionId") Then _currentSessionId = additionalInfo("SessionId")
            Catch ex As Exception
                logger.Error(ex, "{D8A98E46-49FE-417D-8D5B-6619D3E1C4E5}", "Error parsing Perugia connection options")
            End Try
        End If
    End Sub

    Private Sub HandleSendTimingMessagesEvent(ByVal sender As Object, ByVal e As SendTimingMessagesEventArgs)
        ' Copies the batch with ToList before queueing, so the receiver holds its own list.
        _tAndSMessageReceiver.AddMessagesToQueue(e.TimingMessages.ToList)
    End Sub

    ''' <summary>
    ''' Reports a parser-detected server error to listeners. _connectionStatus is left unchanged, so
    ''' ConnectionStatus does not show this error.
    ''' </summary>
    Private Sub HandleErrorReceivedFromPerugia(ByVal sender As Object, ByVal e As ErrorReceivedFromHttpEndPointEventArgs)
        ' Propagate connection status change
        Dim items As New List(Of CommunicationInterfaceConnectionStatusChangedItem) From {
            New CommunicationInterfaceConnectionStatusChangedItem(eCommunicationInterfaceStatus.ErrorReceivedFromServer, _host, e.MessageFromServer)
        }

        RaiseEvent ConnectionStatusChanged(Me, New CommunicationInterfaceConnectionChangedEventArgs(items, "Perugia Timing"))
    End Sub

    ''' <summary>
    ''' One polling pass. The steps run in order: refresh check, token, event details, entrants,
    ''' session schedule, and then a full passings reload and SignalR (re)subscription when needed.
    ''' Every exit goes through Finally, which releases the reentry guard and re-arms the timer
    ''' unless stopping.
    ''' </summary>
    Private Sub HandleTimerCallback(ByVal state As Object)
        If _isStopping Then
            Return
        End If

        ' A pass already running makes this callback exit at once, for example when
        ' RequestImmediateRefresh fires the timer mid-pass. The refresh flag stays set, so the
        ' next scheduled tick picks it up.
        If Interlocked.Exchange(_isProcessing, 1) = 1 Then
            Return
        End If

        Try
            Dim shouldLoadSchedule As Boolean
            ' The check and the clear happen together under the lock. A refresh requested after
            ' this point sets the flag again and is handled next tick instead of being lost.
            SyncLock _signalRLock
                shouldLoadSchedule = _isFirstLoad OrElse _signalRRefreshRequested
                If shouldLoadSchedule Then
                    _signalRRefreshRequested = False
                End If
            End SyncLock

            If Not shouldLoadSchedule Then
                ' The Finally block still re-arms the timer, so an idle interface wakes every
                ' second just to test the flags.
                Return
            End If

            Dim tokenValue As String
            SyncLock _signalRLock
                tokenValue = _signalRToken
            End SyncLock

            ' A cached token is reused across passes and fetched only when empty. HandleApiFailure
            ' clears it, so the pass after an API failure fetches a new one.
            If String.IsNullOrWhiteSpace(tokenValue) Then
                tokenValue = RetrieveAuthenticationToken()
                If String.IsNullOrWhiteSpace(tokenValue) Then
                    _parser.NotifyError("Unable to retrieve authentication token.")
                    ' Setting _isStopping makes ResetTimer stop re-arming, so polling halts until
                    ' StartInterface runs again.
                    _isStopping = True
                    StopSignalRConnection()
                    Return
                End If

                SyncLock _signalRLock
                    _signalRToken = tokenValue
                End SyncLock
            End If

            If _webApiRequests Is Nothing Then
                _webApiRequests = WebApiRequestsFactory.CreateWebApiRequests()
            End If

            Dim manifestazioneId As Guid
            ' The event id must parse as a GUID. HandleApiFailure sets the refresh flag, so this
            ' check and its error status repeat each tick until the configuration changes.
            If Not Guid.TryParse(_eventId, manifestazioneId) Then
                ' Fatal configuration error — retrying will never succeed.
                HandleApiFailure("session schedule", "Configured EventId is not a valid GUID.", Nothing)
                Return
            End If

            ' Resolve the garaId used by LoadEventRaceEntrants and LoadEventSessions;
            ' fall back to the configured championship id.
            Dim garaId As Integer? = Nothing
            ' The parser's id is preferred over the configured one. For example, parser "" with
            ' configured "15" gives garaId 15, while both empty or "abc" leave garaId Nothing and
            ' skip the entrants load.
            Dim garaIdCandidate = _parser.CurrentChampionshipId
            If String.IsNullOrWhiteSpace(garaIdCandidate) Then garaIdCandidate = _championshipId
            Dim parsedGaraId As Integer
            If Not String.IsNullOrWhiteSpace(garaIdCandidate) AndAlso Integer.TryParse(garaIdCandidate, parsedGaraId) Then
                garaId = parsedGaraId
            Else
                logger.Debug("{9F3A4A52-6446-47BC-8A1B-4F46F94DA6A9}",
                    $"garaId not resolved — CurrentChampionshipId={If(String.IsNullOrWhiteSpace(_parser.CurrentChampionshipId), "(empty)", _parser.CurrentChampionshipId)}, _championshipId={If(String.IsNullOrWhiteSpace(_championshipId), "(empty)", _championshipId)}")
            End If

            Dim eventDetails As Manifestazione = Nothing
            Dim sessionData As SessioniManifestazione = Nothing
            Dim entrantsSnapshot As IscrittiGara = Nothing

            logger.Debug("{9F3A4A52-6446-47BC-8A1B-4F46F94DA6A9}",
                         $"Requesting Perugia event details: baseUri={_parser.ApiBaseUri}, manifestazioneId={manifestazioneId}")

            Try
                ' A failed or empty event lookup is not fatal. Nothing is handed to the parser and
                ' the pass continues.
                eventDetails = _webApiRequests.LoadEvent(_parser.ApiBaseUri, tokenValue, manifestazioneId)
                If eventDetails Is Nothing Then
                    logger.Debug("{7C30F404-3F08-44CE-999A-F67C2030D5CE}",
                                 $"LoadEvent returned null. manifestazioneId={manifestazioneId}")
                End If
            Catch ex As Exception
                logger.Warn(ex, "{DA41E05F-6D79-43B2-B5FB-80019130E3AF}",
                             $"LoadEvent threw an exception. baseUri={_parser.ApiBaseUri}, manifestazioneId={manifestazioneId}")
            End Try

            _parser.UpdateManifestazioneDetails(eventDetails)

            If garaId.HasValue Then
                Try
                    entrantsSnapshot = _webApiRequests.LoadEventRaceEntrants(_parser.ApiBaseUri,
                                                                            tokenValue,
                                                                            manifestazioneId,
                                                                            garaId.Value)
                Catch ex As Exception
                    logger.Warn(ex, "{4D3D943D-3C06-4FD8-8FB4-7758E6B01199} Error retrieving Perugia race entrants; falling through to continue processing.")
                End Try
            Else
                logger.Debug("{4D3D943D-3C06-4FD8-8FB4-7758E6B01199}",
                    "Skipping LoadEventRaceEntrants — garaId not yet resolved.")
            End If

            ' The cached snapshot is overwritten even with Nothing. After a failed or skipped
            ' load, hub passings then fall back to minimal entrant nodes and trigger refreshes.
            _parser.UpdateEntrants(entrantsSnapshot)
            SyncLock _snapshotLock
                _latestEntrantsSnapshot = entrantsSnapshot
            End SyncLock

            Try
                ' Unlike the event and entrants loads, a schedule failure ends the pass through
                ' HandleApiFailure. That drops SignalR and the token, so the next pass starts from
                ' a fresh login.
                sessionData = _webApiRequests.LoadEventSessions(_parser.ApiBaseUri,
                                                                tokenValue,
                                                                manifestazioneId,
                                                                garaId)
            Catch ex As Exception
                HandleApiFailure("session schedule", "Unable to retrieve session information from Perugia.", ex)
                Return
            End Try

            _parser.UpdateSessionDefinitionSnapshot(sessionData)
            ' Returning here leaves _isFirstLoad set, so the schedule is polled every tick until
            ' it arrives.
            If sessionData Is Nothing Then
                logger.Debug("{D8725E4D-2C22-4183-A6DE-6C3363C9A20A}",
                             "Perugia returned no session data; waiting for active session.")
                Return
            End If

            SyncLock _snapshotLock
                ' Only a non-Nothing schedule replaces the cached definition. The hub passings
                ' handler reads it to attach the Manifestazione, Gara and Sessione context.
                _latestSessionDefinition = sessionData
            End SyncLock

            ' The ids are captured before ProcessSessionData changes them. The comparison further
            ' down uses them to detect a switch to another session.
            Dim previousSessionId As String = _currentSessionId
            Dim previousChampionshipId As String = _championshipId

            ' The parser resolves the active session from the schedule and updates its own current
            ' ids. The result says whether an active session was found.
            Dim hasActiveSession As Boolean = _parser.ProcessSessionData(sessionData)

            Dim parsedSessionId As String = _parser.CurrentSessionId
            Dim parsedChampionshipId As String = _parser.CurrentChampionshipId

            ' An active session overrides the stored ids. Otherwise only blank ones are filled, so
            ' configured ids survive while nothing is live.
            If hasActiveSession Then
                _championshipId = parsedChampionshipId
                _currentSessionId = parsedSessionId
            Else
                If String.IsNullOrWhiteSpace(_championshipId) Then _championshipId = parsedChampionshipId
                If String.IsNullOrWhiteSpace(_currentSessionId) Then _currentSessionId = parsedSessionId
            End If

            ' If no entrants were loaded above, retry now that the session schedule
            ' has resolved the garaId.
            If hasActiveSession AndAlso entrantsSnapshot Is Nothing Then
                Dim resolvedGaraId As Integer
                ' parsedChampionshipId must be numeric for the retry. If it is not, the entrants
                ' stay Nothing for this pass.
                If Integer.TryParse(parsedChampionshipId, resolvedGaraId) Then
                    Try
                        entrantsSnapshot = _webApiRequests.LoadEventRaceEntrants(_parser.ApiBaseUri,
                                                                                  tokenValue,
                                                                                  manifestazioneId,
                                                                                  resolvedGaraId)
                        _parser.UpdateEntrants(entrantsSnapshot)
                        SyncLock _snapshotLock
                            _latestEntrantsSnapshot = entrantsSnapshot
                        End SyncLock
                    Catch ex As Exception
                        logger.Warn(ex, "{4D3D943D-3C06-4FD8-8FB4-7758E6B01199} Error retrieving Perugia race entrants (retry after active session found); falling through.")
                    End Try
                End If
            End If

            ' Early return keeps _isFirstLoad set, so the schedule keeps being polled until both
            ' ids are known.
            If String.IsNullOrWhiteSpace(_championshipId) OrElse String.IsNullOrWhiteSpace(_currentSessionId) Then
                logger.Debug("{D8725E4D-2C22-4183-A6DE-6C3363C9A20A}",
                             "Perugia session or championship identifiers missing; skipping transiti request.")
                Return
            End If

            ' The full passings reload and the SignalR (re)subscription run when SignalR is not
            ' connected or the active session's ids differ from those held before this pass. A
            ' refresh for the same connected session only re-pulls the event, entrants and schedule.
            If hasActiveSession AndAlso
               (Not _signalRConnected OrElse
                Not (String.Equals(previousSessionId, parsedSessionId, StringComparison.OrdinalIgnoreCase) AndAlso
                    String.Equals(previousChampionshipId, parsedChampionshipId, StringComparison.OrdinalIgnoreCase))) Then

                ' Clearing lap counts and live state means the new session's first standings and
                ' first live state are emitted, even if their values equal the previous session's.
                SyncLock _standingsLock
                    _standingsLapCounts.Clear()
                End SyncLock

                SyncLock _liveStateLock
                    _liveStateInitialized = False
                End SyncLock

                Dim sessionPassings As TransitiSessione = Nothing
                Try
                    ' CInt throws on a non-numeric championship id. That exception reaches the
                    ' outer Catch, which logs it and requests another pass.
                    sessionPassings = _webApiRequests.LoadEventSessionPassings(_parser.ApiBaseUri,
                                                                               tokenValue,
                                                                               manifestazioneId,
                                                                               CInt(parsedChampionshipId),
                                                                               parsedSessionId,
                                                                               Nothing)
                Catch ex As Exception
                    HandleApiFailure("session passings", "Unable to retrieve session passings from Perugia.", ex)
                    Return
                End Try

                ' Returning before EnsureSignalRConnection and before clearing _isFirstLoad makes
                ' every tick retry the reload until passings exist.
                If sessionPassings Is Nothing Then
                    logger.Debug("{D8725E4D-2C22-4183-A6DE-6C3363C9A20A}",
                                 "Perugia returned no session passings; session may not have started yet.")
                    Return
                End If

                Dim eventTime As DateTime = DateTime.Now
                ' The serialised payload goes to the parser alongside the typed object as the raw
                ' form of the messages.
                Dim rawMessage As String = Newtonsoft.Json.JsonConvert.SerializeObject(sessionPassings, Newtonsoft.Json.Formatting.None)
                Dim messageList As List(Of GalveZa.Core.Definitions.Communication.Messages.BaseTimingMessage) = _parser.BuildMessages(sessionPassings, rawMessage, eventTime)

                If messageList IsNot Nothing AndAlso messageList.Count > 0 Then
                    _parser.EmitMessages(messageList)
                End If

                ' Subscription happens after the baseline passings are emitted, so hub updates
                ' follow the full reload.
                EnsureSignalRConnection(tokenValue)
            End If

            SyncLock _signalRLock
                ' Reached only by a complete pass. From here on a pass does work only when a
                ' refresh is requested.
                _isFirstLoad = False
            End SyncLock

            ' Moves a status previously set to ConnectionError by HandleApiFailure back to
            ' Connected and notifies listeners once.
            If _connectionStatus.ConnectionStatus = eCommunicationInterfaceStatus.ConnectionError Then
                _connectionStatus.ConnectionStatus = eCommunicationInterfaceStatus.Connected
                _connectionStatus.Message = String.Empty
                RaiseEvent ConnectionStatusChanged(Me, New CommunicationInterfaceConnectionChangedEventArgs(ConnectionStatus, "Perugia Timing"))
            End If
        Catch ex As Exception
            logger.Error(ex, "{86A64037-1F85-41CE-BA21-1BD3A05B8C45}",
                         "Error processing Perugia live timing data.")
            ' Any unexpected exception in the pass schedules another attempt unless the interface
            ' is stopping.
            SyncLock _signalRLock
                If Not _isStopping Then
                    _signalRRefreshRequested = True
                End If
            End SyncLock
        Finally
            ' The guard is released before re-arming, so the next callback is not rejected as a
            ' reentry.
            Interlocked.Exchange(_isProcessing, 0)
            ResetTimer()
        End Try
    End Sub

    ''' <summary>
    ''' Re-arms the one-shot timer. A period of Timeout.Infinite means it fires once, _timerInterval
    ''' milliseconds from now.
    ''' </summary>
    Private Sub ResetTimer()
        SyncLock _timerLock
            If _isStopping OrElse _timer Is Nothing Then
                Return
            End If
            _timer.Change(_timerInterval, Timeout.Infinite)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Hub handlers call this to ask for a new pass. It sets the flag and fires the timer with a
    ''' zero due time. If a pass is already running, the guard in HandleTimerCallback defers the
    ''' work to the next tick.
    ''' </summary>
    Private Sub RequestImmediateRefresh()
        SyncLock _signalRLock
            If _isStopping Then
                Return
            End If

            _signalRRefreshRequested = True
        End SyncLock

        SyncLock _timerLock
            If _timer Is Nothing Then
                Return
            End If

            _timer.Change(0, Timeout.Infinite)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Records an API failure. It logs the failure, marks the shared status as ConnectionError,
    ''' notifies listeners and tells the parser. Unless stopping, it drops the SignalR connection,
    ''' clears the token and requests another pass, so recovery starts from a fresh login.
    ''' </summary>
    Private Sub HandleApiFailure(ByVal context As String, ByVal friendlyMessage As String, ByVal ex As Exception)
        If ex IsNot Nothing Then
            logger.Error(ex, $"{{41CFA03A-A1C7-4E9F-800C-4B8B1D2FD1AA}} Error while requesting Perugia {context}.")
        Else
            logger.Warn($"{{41CFA03A-A1C7-4E9F-800C-4B8B1D2FD1AA}} Perugia {context} request returned no data.")
        End If

        _connectionStatus.ConnectionStatus = eCommunicationInterfaceStatus.ConnectionError
        _connectionStatus.Message = friendlyMessage
        RaiseEvent ConnectionStatusChanged(Me, New CommunicationInterfaceConnectionChangedEventArgs(ConnectionStatus, "Perugia Timing"))
        _parser.NotifyError(friendlyMessage)

        If Not _isStopping Then
            StopSignalRConnection()
            SyncLock _signalRLock
                _signalRToken = String.Empty
                _signalRRefreshRequested = True
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Connects to the hub and subscribes to the parser's current championship and session group.
    ''' Everything runs under _signalRLock, so other lock users wait while each start, stop or
    ''' subscribe call is waited on for up to five seconds.
    ''' </summary>
    Private Sub EnsureSignalRConnection(ByVal token As String)
        SyncLock _signalRLock
            If String.IsNullOrWhiteSpace(token) OrElse String.IsNullOrWhiteSpace(_eventId) Then
                Return
            End If

            If _webApiRequests Is Nothing Then
                _webApiRequests = WebApiRequestsFactory.CreateWebApiRequests()
            End If

            If _signalRConnector Is Nothing Then
                ' Handlers are attached only when a new connector is created, so one connector
                ' never gets duplicate subscriptions.
                _signalRConnector = WebSignalRConnectorFactory.CreateWebSignalRConnector()
                AttachSignalREvents(_signalRConnector)
            End If

            ' An existing connection is unsubscribed and stopped before reconnecting. Timeouts and
            ' failures here are logged and do not block the new connection.
            If _signalRConnected Then
                Try
                    Dim existingEventGuid As Guid
                    If Guid.TryParse(_eventId, existingEventGuid) Then
                        Dim existingChampionshipId As String = _parser.CurrentChampionshipId
                        Dim existingSessionId As String = _parser.CurrentSessionId

                        If Not String.IsNullOrWhiteSpace(existingChampionshipId) AndAlso Not String.IsNullOrWhiteSpace(existingSessionId) Then
                            Try
                                Dim unsubscribeOld As Task = _signalRConnector.UnsubscribeFromHubGroupAsync(existingEventGuid,
                                                                                                           CInt(existingChampionshipId),
                                                                                                           existingSessionId)
                                If unsubscribeOld IsNot Nothing Then
                                    ' Wait with a timeout gives up after five seconds and moves
                                    ' on. When the task finished in time, GetResult rethrows its
                                    ' fault so the surrounding Catch can log it.
                                    If Not unsubscribeOld.Wait(TimeSpan.FromSeconds(5)) Then
                                        logger.Warn("{5820D4DE-2D4F-4585-BCA1-9178064F75DE}", $"Perugia SignalR unsubscribe SignalR group {existingChampionshipId}/{existingSessionId} timed out.")
                                    Else
                                        unsubscribeOld.GetAwaiter().GetResult()
                                    End If
                                End If
                            Catch ex As Exception
                                logger.Warn(ex, "{38FBC836-0DE6-4BD0-8D34-8EF3B8042B76}", $"Perugia SignalR unsubscribe SignalR group {existingChampionshipId}/{existingSessionId} failed.")
                            End Try
                        End If
                    End If

                    Try
                        Dim stopTask As Task = _signalRConnector.StopHubConnectionAsync()
                        If stopTask IsNot Nothing Then
                            If Not stopTask.Wait(TimeSpan.FromSeconds(5)) Then
                                logger.Warn("{5820D4DE-2D4F-4585-BCA1-9178064F75DE}", "Perugia SignalR stop existing SignalR connection timed out.")
                            Else
                                stopTask.GetAwaiter().GetResult()
                            End If
                        End If
                    Catch ex As Exception
                        logger.Warn(ex, "{38FBC836-0DE6-4BD0-8D34-8EF3B8042B76}", "Perugia SignalR stop existing SignalR connection failed.")
                    End Try
                Catch ex As Exception
                    logger.Warn(ex, "{B4B67B95-23F0-4C39-A6AF-9E463DB64AEE} Error stopping existing Perugia SignalR connection.")
                End Try

                ' The flag is cleared before reconnecting, so a failure below leaves the state
                ' disconnected.
                _signalRConnected = False
            End If

            Dim eventGuid As Guid
            If Not Guid.TryParse(_eventId, eventGuid) Then
                logger.Warn($"{{89E5A4DC-4B45-4D91-83BC-294BCB0791ED}} Unable to parse event id for Perugia SignalR subscription: {_eventId}")
                Return
            End If

            Dim championshipIdCandidate As String = _parser.CurrentChampionshipId
            Dim sessionIdCandidate As String = _parser.CurrentSessionId
            ' The parser's API base URI is preferred, with _host as the fallback. Trailing slashes
            ' are trimmed either way.
            Dim signalRBaseUri As String = If(Not String.IsNullOrWhiteSpace(_parser.ApiBaseUri),
                                             _parser.ApiBaseUri,
                                             _host)

            If Not String.IsNullOrWhiteSpace(signalRBaseUri) Then
                signalRBaseUri = signalRBaseUri.TrimEnd("/"c)
            End If

            Try
                Dim startTask As Task = _signalRConnector.StartHubConnectionAsync(signalRBaseUri, token)
                If startTask IsNot Nothing Then
                    If Not startTask.Wait(TimeSpan.FromSeconds(5)) Then
                        logger.Warn("{5820D4DE-2D4F-4585-BCA1-9178064F75DE}", "Perugia SignalR start SignalR connection timed out.")
                        ' Returning here leaves _signalRConnected False, so the next pass that
                        ' reaches the reload branch tries again.
                        Return
                    Else
                        startTask.GetAwaiter().GetResult()
                    End If
                End If

                ' Both ids must be present to subscribe. Otherwise the hub connection stays
                ' started but counts as not connected.
                If Not String.IsNullOrWhiteSpace(championshipIdCandidate) AndAlso
               Not String.IsNullOrWhiteSpace(sessionIdCandidate) Then
                    Dim subscribeTask As Task = _signalRConnector.SubscribeToHubGroupAsync(eventGuid,
                                                                                           CInt(championshipIdCandidate),
                                                                                           sessionIdCandidate)
                    If subscribeTask IsNot Nothing Then
                        If Not subscribeTask.Wait(TimeSpan.FromSeconds(5)) Then
                            logger.Warn("{5820D4DE-2D4F-4585-BCA1-9178064F75DE}", $"Perugia SignalR subscribe SignalR group {championshipIdCandidate}/{sessionIdCandidate} timed out.")
                            Return
                        Else
                            subscribeTask.GetAwaiter().GetResult()
                        End If
                    End If
                Else
                    logger.Warn("{B7355F61-6D86-4C92-A862-7F3320E04977}", $"Perugia race or session identifier missing; skipping SignalR subscription for event {eventGuid}.")
                    Return
                End If

                ' The token and connected flag are set only after the start and the subscription
                ' both completed successfully.
                _signalRToken = token
                _signalRConnected = True
            Catch ex As Exception
                ' Any failure while starting or subscribing stops the connection again, so a
                ' half-open connection is not left behind.
                logger.Error(ex, "{14E0D247-1F8C-4DA2-93D0-3D0CE323D5AB}", "Error establishing Perugia SignalR connection.")
                Try
                    Dim stopAfterFailureTask As Task = _signalRConnector.StopHubConnectionAsync()

                    If stopAfterFailureTask IsNot Nothing Then
                        If Not stopAfterFailureTask.Wait(TimeSpan.FromSeconds(5)) Then
                            logger.Warn("{5820D4DE-2D4F-4585-BCA1-9178064F75DE}", "Perugia SignalR stop SignalR connection after failure timed out.")
                        Else
                            stopAfterFailureTask.GetAwaiter().GetResult()
                        End If
                    End If
                Catch stopEx As Exception
                    logger.Warn(stopEx, "{38FBC836-0DE6-4BD0-8D34-8EF3B8042B76}", "Perugia SignalR stop SignalR connection after failure failed.")
                End Try
                _signalRConnected = False
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Tears down the hub connection. Handlers are detached first so no more callbacks arrive
    ''' during shutdown. The unsubscribe and stop are attempted only when connected, and Finally
    ''' drops the connector even if they throw.
    ''' </summary>
    Private Sub StopSignalRConnection()
        Dim connectorInstance As IWebSignalRConnector = Nothing
        SyncLock _signalRLock
            If _signalRConnector Is Nothing Then
                Return
            End If

            connectorInstance = _signalRConnector
            DetachSignalREvents(connectorInstance)

            Try
                If _signalRConnected Then
                    Dim eventGuid As Guid
                    If Guid.TryParse(_eventId, eventGuid) Then
                        Dim championshipIdCandidate As String = _parser.CurrentChampionshipId
                        Dim sessionIdCandidate As String = _parser.CurrentSessionId
                        If Not String.IsNullOrWhiteSpace(championshipIdCandidate) AndAlso Not String.IsNullOrWhiteSpace(sessionIdCandidate) Then
                            Try
                                Dim unsubscribeTask As Task = connectorInstance.UnsubscribeFromHubGroupAsync(eventGuid, CInt(championshipIdCandidate), sessionIdCandidate)
                                If unsubscribeTask IsNot Nothing Then
                                    If Not unsubscribeTask.Wait(TimeSpan.FromSeconds(5)) Then
                                        logger.Warn("{5820D4DE-2D4F-4585-BCA1-9178064F75DE}", $"Perugia SignalR unsubscribe SignalR group {championshipIdCandidate}/{sessionIdCandidate} timed out.")
                                    Else
                                        unsubscribeTask.GetAwaiter().GetResult()
                                    End If
                                End If
                            Catch ex As Exception
                                logger.Warn(ex, "{38FBC836-0DE6-4BD0-8D34-8EF3B8042B76}", $"Perugia SignalR unsubscribe SignalR group {championshipIdCandidate}/{sessionIdCandidate} failed.")
                            End Try
                        End If
                    End If

                    Try
                        Dim stopTask As Task = connectorInstance.StopHubConnectionAsync()
                        If stopTask IsNot Nothing Then
                            If Not stopTask.Wait(TimeSpan.FromSeconds(5)) Then
                                logger.Warn("{5820D4DE-2D4F-4585-BCA1-9178064F75DE}", "Perugia SignalR stop SignalR connection timed out.")
                            Else
                                stopTask.GetAwaiter().GetResult()
                            End If
                        End If
                    Catch ex As Exception
                        logger.Warn(ex, "{38FBC836-0DE6-4BD0-8D34-8EF3B8042B76}", "Perugia SignalR stop SignalR connection failed.")
                    End Try
                End If
            Catch ex As Exception
                logger.Warn(ex, "{E2C980CC-5F88-4F2F-A6CF-5A5D46E5AFCE} Error stopping Perugia SignalR connection.")
            Finally
                _signalRConnector = Nothing
                _signalRConnected = False
            End Try
        End SyncLock

        ' These resets happen outside _signalRLock, each under its own lock, matching how the
        ' handlers take them.
        SyncLock _standingsLock
            _standingsLapCounts.Clear()
        End SyncLock

        SyncLock _liveStateLock
            _liveStateInitialized = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' Wires all six hub notifications to this class. It must mirror DetachSignalREvents exactly,
    ''' or handlers leak or stay attached.
    ''' </summary>
    Private Sub AttachSignalREvents(ByVal connector As IWebSignalRConnector)
        AddHandler connector.NotifySessionPassings, AddressOf SignalRConnector_NotifySessionPassings
        AddHandler connector.NotifySessionStandings, AddressOf SignalRConnector_NotifySessionStandings
        AddHandler connector.NotifySessionPassingsChange, AddressOf SignalRConnector_NotifySessionPassingsChange
        AddHandler connector.NotifySessionStartTime, AddressOf SignalRConnector_NotifySessionStartTime
        AddHandler connector.NotifySessionState, AddressOf SignalRConnector_NotifySessionState
        AddHandler connector.NotifyLiveSessionState, AddressOf SignalRConnector_NotifyLiveSessionState
    End Sub

    Private Sub DetachSignalREvents(ByVal connector As IWebSignalRConnector)
        If connector Is Nothing Then
            Return
        End If

        RemoveHandler connector.NotifySessionPassings, AddressOf SignalRConnector_NotifySessionPassings
        RemoveHandler connector.NotifySessionStandings, AddressOf SignalRConnector_NotifySessionStandings
        RemoveHandler connector.NotifySessionPassingsChange, AddressOf SignalRConnector_NotifySessionPassingsChange
        RemoveHandler connector.NotifySessionStartTime, AddressOf SignalRConnector_NotifySessionStartTime
        RemoveHandler connector.NotifySessionState, AddressOf SignalRConnector_NotifySessionState
        RemoveHandler connector.NotifyLiveSessionState, AddressOf SignalRConnector_NotifyLiveSessionState
    End Sub

    ''' <summary>
    ''' Handles one real-time passing. It drops packets for another championship or session and
    ''' attaches the cached event, gara, session and entrant context. It then rebuilds the passing
    ''' as a one-entrant TransitiSessione and runs it through the parser like a full reload. Every
    ''' failure is logged and the packet dropped.
    ''' </summary>
    Private Sub SignalRConnector_NotifySessionPassings(ByVal sender As Object, ByVal e As Transito)
        If e Is Nothing Then
            Return
        End If

        Try
            Dim locked_manifestazioneObj As Object = Nothing
            Dim locked_garaObj As Object = Nothing
            Dim locked_sessioneObj As Object = Nothing
            Dim locked_iscrittiSnapshot As IscrittiGara = Nothing

            Dim sessionPassingsToken As JObject = Nothing
            Try
                sessionPassingsToken = JObject.FromObject(e)
            Catch ex As Exception
                logger.Warn(ex, "{B3CB6936-E64F-419F-9798-102FC69EF4BA}",
                              "Unable to convert Perugia transito payload to JSON; packet ignored.")
                Return
            End Try

            If sessionPassingsToken Is Nothing OrElse sessionPassingsToken.Type <> JTokenType.Object Then
                logger.Warn("{7E6DDB27-8DD6-4AFE-8A37-8A069E0F0919}", "Perugia transito payload conversion returned no data; packet ignored.")
                Return
            End If

            ' GaraId may arrive as a number or a numeric string. A packet without SessioneId is
            ' assumed to belong to the current session.
            Dim locked_garaId As Integer? = ExtractIntegerValue(sessionPassingsToken, "GaraId")
            Dim sessioneIdToken As String = sessionPassingsToken.Value(Of String)("SessioneId")
            Dim locked_sessioneIdValue As String = If(Not String.IsNullOrWhiteSpace(sessioneIdToken),
                                                      sessioneIdToken,
                                                      _currentSessionId)

            ' Check if the incoming transito belongs to the competition that we are currently receiving data from. If it does not, then ignore it and do not parse it.
            Dim currentChampionshipId As String = _championshipId
            Dim currentSessionId As String = _currentSessionId

            ' A mismatch needs both sides to have a value. For example, GaraId 7 against "7"
            ' passes, GaraId 0 or a missing GaraId skips the check, and SessioneId "B" against
            ' current "A" drops the packet.
            Dim championshipMismatch As Boolean = (locked_garaId.HasValue AndAlso locked_garaId.Value <> 0 AndAlso
                                                   Not String.IsNullOrWhiteSpace(currentChampionshipId) AndAlso
                                                   Not String.Equals(locked_garaId.Value.ToString(), currentChampionshipId,
                                                                     StringComparison.OrdinalIgnoreCase))
            Dim sessionIdMismatch As Boolean = (Not String.IsNullOrWhiteSpace(sessioneIdToken) AndAlso
                                                Not String.IsNullOrWhiteSpace(currentSessionId) AndAlso
                                                Not String.Equals(sessioneIdToken, currentSessionId,
                                                                  StringComparison.OrdinalIgnoreCase))

            If championshipMismatch OrElse sessionIdMismatch Then
                logger.Debug("{6D4F2B8A-1C9E-4E37-A5B0-3F8D7C2E9A16}",
                             $"Perugia transito for {locked_garaId}/{sessioneIdToken} ignored; subscribed to {currentChampionshipId}/{currentSessionId}.")
                Return
            End If

            ' Only references are copied under the lock, so the heavier JSON work below runs
            ' without holding it.
            SyncLock _snapshotLock
                If _latestSessionDefinition?.Manifestazione IsNot Nothing Then
                    locked_manifestazioneObj = _latestSessionDefinition.Manifestazione
                End If

                ' Matches the cached session by session id and, when the packet carries a GaraId,
                ' also by gara id.
                Dim matchingSession As SessioneGara =
                    If(_latestSessionDefinition?.SessioniGara IsNot Nothing,
                       _latestSessionDefinition.SessioniGara.FirstOrDefault(Function(s) s IsNot Nothing AndAlso
                                                                                     s.Sessione IsNot Nothing AndAlso
                                                                                     String.Equals(s.Sessione.SessioneId, locked_sessioneIdValue, StringComparison.OrdinalIgnoreCase) AndAlso
                                                                                     (Not locked_garaId.HasValue OrElse s.Sessione.GaraId = locked_garaId.Value)),
                       Nothing)

                If matchingSession IsNot Nothing Then
                    ' Sessione and Gara are read by property name through reflection. A missing
                    ' property yields Nothing instead of failing.
                    Dim matchingSessionType As Type = matchingSession.GetType()
                    locked_sessioneObj = matchingSessionType.GetProperty("Sessione")?.GetValue(matchingSession, Nothing)
                    locked_garaObj = matchingSessionType.GetProperty("Gara")?.GetValue(matchingSession, Nothing)
                End If

                locked_iscrittiSnapshot = _latestEntrantsSnapshot
            End SyncLock

            Dim locked_deserialisedSessionPassings As Transito = Nothing
            Try
                ' Turning the token back into a Transito checks that the payload has the expected
                ' shape before any work is done on it.
                locked_deserialisedSessionPassings = sessionPassingsToken.ToObject(Of Transito)()
            Catch ex As Exception
                logger.Warn(ex, "{A3811A06-02D0-43D9-8DCC-440F1A3F4461}",
                                "Perugia transito payload could not be materialized; packet ignored.")
                Return
            End Try

            If locked_deserialisedSessionPassings Is Nothing Then
                logger.Warn("{5D8C33BA-183E-4EF3-A3E1-9B50B496E027}", "Perugia SignalR transito conversion failed; ignoring packet.")
                Return
            End If

            Dim iscrittoNode As JObject = Nothing
            Dim usedFallbackEntrant As Boolean = False
            If locked_iscrittiSnapshot IsNot Nothing Then
                iscrittoNode = FindMatchingEntrantNode(locked_iscrittiSnapshot, sessionPassingsToken)
            End If

            ' No cached entrant means the cache is missing or stale. The minimal node keeps the
            ' passing flowing while a refresh reloads the entrants.
            If iscrittoNode Is Nothing Then
                iscrittoNode = BuildFallbackEntrantNode(sessionPassingsToken)
                usedFallbackEntrant = iscrittoNode IsNot Nothing
            End If

            If iscrittoNode Is Nothing Then
                logger.Debug("{CFB013A4-5A60-4D54-AA6B-6037E6CB34B3}",
                             "Perugia SignalR transito without entrant details; requesting refresh.")
                ' A passing with no usable IscrittoId is dropped. The refresh may bring entrant
                ' details for later packets.
                RequestImmediateRefresh()
                Return
            End If

            If usedFallbackEntrant Then
                RequestImmediateRefresh()
            End If

            Dim wrapper As JObject = BuildTransitoWrapper(locked_manifestazioneObj, locked_garaObj, locked_sessioneObj, sessionPassingsToken, iscrittoNode)
            If wrapper Is Nothing Then
                logger.Warn("{21329D02-02CF-4CD6-9B21-075CD2F44BBE}", "Perugia SignalR wrapper conversion failed; ignoring packet.")
                Return
            End If

            Dim parsedWrapper As TransitiSessione = Nothing
            Try
                ' Deserialising the wrapper checks the hand-built shape against TransitiSessione
                ' before it reaches the parser.
                parsedWrapper = wrapper.ToObject(Of TransitiSessione)()
            Catch ex As Exception
                logger.Warn(ex, "{3FA4B0BE-3C87-4D6C-9A68-931F36B65C59}",
                                "Perugia SignalR wrapper conversion failed; ignoring packet.")
                Return
            End Try

            If parsedWrapper Is Nothing Then
                logger.Warn("{21329D02-02CF-4CD6-9B21-075CD2F44BBE}", "Perugia SignalR wrapper conversion failed; ignoring packet.")
                Return
            End If

            Dim eventTime As DateTime = DateTime.Now
            Dim rawMessage As String = Newtonsoft.Json.JsonConvert.SerializeObject(parsedWrapper, Newtonsoft.Json.Formatting.None)
            ' The timestamp is local time at receipt, not the passing time in the payload.
            Dim liveMessages As List(Of GalveZa.Core.Definitions.Communication.Messages.BaseTimingMessage) = _parser.BuildMessages(parsedWrapper, rawMessage, eventTime)

            If liveMessages IsNot Nothing AndAlso liveMessages.Count > 0 Then
                _parser.EmitMessages(liveMessages)
            End If
        Catch ex As Exception
            logger.Error(ex, "{EE8D3BAF-85E3-493A-AB64-66E0B74EB87D} Error processing real-time Perugia transito packet.")
        End Try
    End Sub

    ''' <summary>
    ''' Turns standings rows into lap-count updates. A car's message is emitted only when its lap
    ''' count rises above the last one emitted, so repeated or out-of-order rows produce nothing.
    ''' </summary>
    Private Sub SignalRConnector_NotifySessionStandings(ByVal sender As Object, ByVal e() As RigaClassifica)
        If e Is Nothing OrElse e.Length = 0 Then
            Return
        End If

        Dim locked_iscrittiSnapshot As IscrittiGara = Nothing
        SyncLock _snapshotLock
            locked_iscrittiSnapshot = _latestEntrantsSnapshot
        End SyncLock

        Dim lapMessages As New List(Of GalveZa.Core.Definitions.Communication.Messages.BaseTimingMessage)()

        For Each standing In e
            If standing Is Nothing Then
                Continue For
            End If

            Dim standingToken As JObject = Nothing
            Try
                standingToken = JObject.FromObject(standing)
            Catch ex As Exception
                logger.Warn(ex, "{E51D0E11-D520-4C23-87D4-0FCBAE2F5820}",
                              "Unable to convert Perugia standings row to JSON; skipping row.")
                Continue For
            End Try

            If standingToken Is Nothing Then
                Continue For
            End If

            ' Rows whose car number cannot be resolved are skipped, because lap counts are keyed
            ' by car number.
            Dim carNumber As String = ResolveCarNumberFromStandings(standingToken, locked_iscrittiSnapshot)
            If String.IsNullOrWhiteSpace(carNumber) Then
                Continue For
            End If

            ' "Giri" is preferred. "GiriTotali" is used only when "Giri" is missing or not an
            ' integer.
            Dim lapValue As Integer? = ExtractIntegerValue(standingToken, "Giri")
            If Not lapValue.HasValue Then
                lapValue = ExtractIntegerValue(standingToken, "GiriTotali")
            End If

            If Not lapValue.HasValue Then
                Continue For
            End If

            Dim lapCount As Integer = lapValue.Value
            ' Negative lap counts are ignored and never stored.
            If lapCount < 0 Then
                Continue For
            End If

            Dim shouldEmit As Boolean = False
            SyncLock _standingsLock
                Dim previousLap As Integer
                ' For example, car "12" stored at 5 laps: a row with 5 or 4 is skipped, while a
                ' row with 6 stores 6 and emits.
                If _standingsLapCounts.TryGetValue(carNumber, previousLap) Then
                    If lapCount <= previousLap Then
                        Continue For
                    End If
                    _standingsLapCounts(carNumber) = lapCount
                Else
                    _standingsLapCounts(carNumber) = lapCount
                End If
                shouldEmit = True
            End SyncLock

            If shouldEmit Then
                ' Only the car number and lap count are known from standings. The other fields are
                ' passed as -1.
                lapMessages.Add(New GalveZa.Core.Definitions.Communication.Messages.LaptimeResultsUpdateMessage(carNumber, lapCount, -1, -1, -1, -1))
            End If
        Next

        If lapMessages.Count > 0 Then
            ' All rows in one notification go out together as a single batch.
            _parser.EmitMessages(lapMessages)
        End If
    End Sub

    Private Sub SignalRConnector_NotifySessionPassingsChange(ByVal sender As Object, ByVal e As Integer)
    End Sub

    Private Sub SignalRConnector_NotifySessionStartTime(ByVal sender As Object, ByVal e As OrarioStart)
        ' The start time payload is not read. Any notice triggers a new polling pass, which picks
        ' up the updated schedule.
        RequestImmediateRefresh()
    End Sub

    Private Sub SignalRConnector_NotifySessionState(ByVal sender As Object, ByVal e As StatoSessione)
        ' The session state payload is not read, and only a new pass is requested.
        RequestImmediateRefresh()
    End Sub

    ''' <summary>
    ''' Emits a race-control text and a heartbeat carrying the mapped track status, but only when
    ''' the live state differs from the last one seen or is the first since a reset.
    ''' </summary>
    Private Sub SignalRConnector_NotifyLiveSessionState(ByVal sender As Object, ByVal e As StatoSessioneLive)
        If e Is Nothing Then
            Return
        End If

        Dim liveState As TipoStatoSessioneLiveEnum = e.Stato
        Dim liveStateName As String = liveState.ToString()
        Dim liveStateLabel As String = If(String.IsNullOrWhiteSpace(liveStateName), "Unknown", liveStateName)

        Dim mappedState As eTrackStatus = MapLiveSessionStateToTrackStatus(liveState, liveStateLabel)
        Dim stateChanged As Boolean = False

        SyncLock _liveStateLock
            ' Repeated notifications of the same state are swallowed here, so listeners see each
            ' change once.
            If Not _liveStateInitialized OrElse Not _lastLiveSessionState.Equals(liveState) Then
                _lastLiveSessionState = liveState
                _liveStateInitialized = True
                stateChanged = True
            End If
        End SyncLock

        If stateChanged Then
            logger.Info("{281CB553-1B49-4E4C-9325-1CC53C9D3A3F}", $"Track Status changed to '{mappedState}' (mapped track status {mappedState}).")

            Dim stateMessages As New List(Of GalveZa.Core.Definitions.Communication.Messages.BaseTimingMessage)()
            Dim messageText As String = $"Track Status changed to {mappedState}."
            stateMessages.Add(New GalveZa.Core.Definitions.Communication.Messages.GeneralRaceControlMessage(messageText, -1))
            stateMessages.Add(New GalveZa.Core.Definitions.Communication.Messages.HeartbeatMessage(mappedState, -1, -1, -1, -1))
            _parser.EmitMessages(stateMessages)

            ' A mapped status of Scheduled or Offline triggers a new pass so the schedule and
            ' active session are re-read.
            If mappedState = eTrackStatus.Scheduled OrElse mappedState = eTrackStatus.Offline Then
                RequestImmediateRefresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns a non-blank token on success and String.Empty on any failure, never Nothing. Callers
    ''' therefore only need a blank check.
    ''' </summary>
    Private Function RetrieveAuthenticationToken() As String
        Try
            If _webApiRequests Is Nothing Then
                _webApiRequests = WebApiRequestsFactory.CreateWebApiRequests()
            End If

            Dim token As String = Nothing
            Try
                token = _webApiRequests.GetToken(_parser.ApiBaseUri, _username, _password)
            Catch ex As Exception
                logger.Warn(ex, "{422E1B1C-1E3C-4BE4-9BA7-238BDE30D35E} Error retrieving Perugia token via IWebApiRequests.")
            End Try

            If Not String.IsNullOrWhiteSpace(token) Then
                Return token
            End If

            logger.Warn("{6D232D05-CC2E-45A2-A8BB-6012225723D2} Unable to retrieve Perugia token via IWebApiRequests.")
            Return String.Empty
        Catch ex As Exception
            logger.Error(ex, "{6B21D469-B67D-4A5B-A8DE-4B181422A57A}", "Unexpected error while retrieving Perugia authentication token.")
            Return String.Empty
        End Try

    End Function
#End Region

#Region "ICommunication Interface Implementation"
    ''' <summary>
    ''' One status item is mutated in place by the timer pass and HandleApiFailure, and it is shared
    ''' by every ConnectionStatus result.
    ''' </summary>
    Private ReadOnly _connectionStatus As New CommunicationInterfaceConnectionStatusChangedItem(eCommunicationInterfaceStatus.Disconnected, "Perugia", String.Empty)
#End Region

#Region "Properties"
    Public Event ConnectionStatusChanged As EventHandler(Of CommunicationInterfaceConnectionChangedEventArgs) Implements ICommunicationInterface.ConnectionStatusChanged

    ''' <summary>
    ''' Each call returns a new list, but it holds the same mutable item instance.
    ''' </summary>
    Public ReadOnly Property ConnectionStatus As List(Of CommunicationInterfaceConnectionStatusChangedItem) Implements ICommunicationInterface.ConnectionStatus
        Get
            Return {_connectionStatus}.ToList
        End Get
    End Property

    ''' <summary>
    ''' Private, so the parser is reachable only through the ICommunicationInterface contract.
    ''' </summary>
    Private ReadOnly Property MessageParser As IMessageParser Implements ICommunicationInterface.MessageParser
        Get
            Return _parser
        End Get
    End Property

#End Region

#Region "ICommunication Interface Methods"
    ''' <summary>
    ''' Re-initialises and starts polling. The timer is created disarmed, _isStopping is cleared,
    ''' the flags and caches are reset, and RequestImmediateRefresh fires the first pass at once.
    ''' _isStopping must be cleared before that call, because the call does nothing while stopping.
    ''' It returns True in every case.
    ''' </summary>
    Public Function StartInterface() As Boolean Implements ICommunicationInterface.StartInterface
        _parser.Start()

        _isStopping = False
        SyncLock _timerLock
            ' Disposing any previous timer first means a repeated start never leaves two timers
            ' driving passes.
            _timer?.Dispose()
            _timer = New System.Threading.Timer(AddressOf HandleTimerCallback, Nothing, Timeout.Infinite, Timeout.Infinite)
        End SyncLock

        SyncLock _signalRLock
            _signalRRefreshRequested = True
            _isFirstLoad = True
        End SyncLock

        SyncLock _standingsLock
            _standingsLapCounts.Clear()
        End SyncLock

        SyncLock _liveStateLock
            _liveStateInitialized = False
        End SyncLock

        RequestImmediateRefresh()
        Return True
    End Function

    ''' <summary>
    ''' Shuts down polling and the hub. _isStopping is set first so a pass in progress does not
    ''' re-arm the timer. The timer is then disposed, SignalR is torn down, state is reset and the
    ''' parser is stopped last.
    ''' </summary>
    Public Sub StopInterface() Implements ICommunicationInterface.StopInterface
        _isStopping = True

        SyncLock _timerLock
            _timer?.Dispose()
            _timer = Nothing
        End SyncLock

        StopSignalRConnection()

        SyncLock _signalRLock
            ' Clearing the flag makes a later StartInterface, which sets it again, the only way to
            ' schedule work.
            _signalRRefreshRequested = False
        End SyncLock

        SyncLock _standingsLock
            _standingsLapCounts.Clear()
        End SyncLock

        SyncLock _liveStateLock
            _liveStateInitialized = False
        End SyncLock

        _parser.Stop()
    End Sub
#End Region

End Class
