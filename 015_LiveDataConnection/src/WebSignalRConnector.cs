using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using LiveDataConnection.Events;
using LiveDataConnection.Interfaces;
using LiveDataConnection.Models;
using LiveDataConnection.Models.Enumerations;
using Microsoft.AspNetCore.SignalR.Client;
using Microsoft.Extensions.DependencyInjection;

namespace LiveDataConnection
{
    /// <summary>
    /// Keeps one hub connection and one event at a time. Subscribing to a different event first
    /// unsubscribes every group of the previous one.
    /// </summary>
    internal class WebSignalRConnector : IWebSignalRConnector
    {
        #region Private fields
        private readonly IWebApiRequests _apiRequests;
        private readonly IUtilityClass _utilityClass;
        private readonly ClassificheHandler _classificheHandler;

        private HubConnection? hubConnection;
        /// <summary>
        /// Updated by start, reconnect and close handlers rather than read from the connection on
        /// each call.
        /// </summary>
        private bool IsHubConnected;


        //Per connessioni hub singola
        private Guid? ManifestazioneId;
        private string? IndirizzoServer;
        private string? Token;
        private string? FusoOrarioId;
        /// <summary>
        /// One entry per (event, race, session) key; duplicates are rejected by AddHubGroup.
        /// </summary>
        private readonly List<GruppoSignalR> GruppiSignalRSottoscritti;
        /// <summary>
        /// Last live state and start time already reported or seeded. They are used to suppress
        /// repeated notifications and to detect the first start.
        /// </summary>
        private TipoStatoSessioneLiveEnum? StatoSessioneLivePrecedente;
        private DateTime? OrarioStartPrecedente;
        #endregion

        #region Events
        /// <summary>
        /// The empty delegate keeps each event non-null, so raising it needs no null check even
        /// with no subscribers.
        /// </summary>
        public event EventHandler<MessageEventArgs> NotifyMessage = delegate { };
        public event EventHandler<TipoHubConnectionState> NotifyHubConnection = delegate { };
        public event EventHandler<StatoSessione> NotifySessionState = delegate { };
        public event EventHandler<StatoSessioneLive> NotifyLiveSessionState = delegate { };
        public event EventHandler<OrarioStart> NotifySessionStartTime = delegate { };
        public event EventHandler<RigaClassifica[]> NotifySessionStandings = delegate { };
        public event EventHandler<Transito> NotifySessionPassings = delegate { };
        public event EventHandler<int> NotifySessionPassingsChange = delegate { };
        public event EventHandler NotifyLiveSessionStateChange = delegate { };
        #endregion

        #region Constructor and destructors
        public WebSignalRConnector()
        {
            _apiRequests = new WebApiRequests();
            _utilityClass = new UtilityClass();
            _classificheHandler = new ClassificheHandler();

            ManifestazioneId = null;
            IndirizzoServer = null;
            Token = null;
            FusoOrarioId = null;
            GruppiSignalRSottoscritti = new List<GruppoSignalR>();
            StatoSessioneLivePrecedente = null;
            OrarioStartPrecedente = null;
        }

        #endregion

        #region Public methods

        #region Sync

        /// <summary>Start connection to the Hub server (Sync)</summary>
        /// <param name="httpUri">HttpClient's Uri of the server.</param>
        /// <param name="token">Token used to log into Hub (provided by ApiLogin method).</param>
        public void StartHubConnection(string httpUri, string token)
        {
            try
            {
                //Azzera attuali riferimenti all'Hub
                ClearHubConnectionAsync(false, true).Wait();

                NotifyHubConnection(this, TipoHubConnectionState.Connecting);

                //Login sull'Hub
                LoginToHubSignalR(httpUri, token);

                if (hubConnection is not null)
                {
                    // The address and token are stored only when a connection was built, so
                    // SubscribeToHubGroup can load the event with the same credentials.
                    IndirizzoServer = httpUri;
                    Token = token;

                    // Handlers are attached before StartAsync, so a close or reconnect during
                    // startup still updates IsHubConnected.
                    hubConnection.Reconnecting += HubConnection_Reconnecting;
                    hubConnection.Reconnected += HubConnection_Reconnected;
                    hubConnection.Closed += HubConnection_Closed;

                    //Sottoscrivi agli eventi dell'hub
                    SubscribeToHubEvents();

                    //avvio connessione
                    hubConnection.StartAsync().Wait();
                    // The cast maps by numeric value, so TipoHubConnectionState must keep
                    // HubConnectionState's numbering.
                    NotifyHubConnection(this, (TipoHubConnectionState)hubConnection.State);
                    IsHubConnected = (hubConnection.State == HubConnectionState.Connected);
                }
                else
                {
                    throw new NullReferenceException("HubConnection is null");
                }
            }
            catch (Exception ex)
            {
                IsHubConnected = false;
                // GetBaseException unwraps the AggregateException thrown by Wait(), so the message
                // shows the real cause. Public methods never throw to the caller; every failure is
                // reported only through NotifyMessage.
                NotifyMessage(this, new MessageEventArgs("StartHubConnection: " + ex.GetBaseException().Message, true));
            }
        }

        /// <summary>Stop Hub connection (Sync).</summary>
        public void StopHubConnection()
        {
            try
            {
                if (hubConnection is null)
                    throw new NullReferenceException("HubConnection is null");

                // StopAsync raises Closed, and HubConnection_Closed then clears the connection,
                // event and group list. A new StartHubConnection is needed before subscribing
                // again.
                hubConnection.StopAsync().Wait();
            }
            catch (Exception ex)
            {
                NotifyMessage(this, new MessageEventArgs("StopHubConnection: " + ex.GetBaseException().Message, true));
            }
        }

        /// <summary>Start to receive data by subscribing to an Hub's groups accordingly to event, race (optional) and session (optional)</summary>
        /// <param name="eventId">EventId of the event to subscribe. Required. </param>
        /// <param name="raceId">RaceId of the race to subscribe. Optional, subscribe to all sessions of the event if not provided.</param>
        /// <param name="sessionId">SessionId of the session to subscribe. Optional, subscribe to all sessions of the race if not provided, or all sessions of the event if also race is not provided.</param>
        public void SubscribeToHubGroup(Guid eventId, int? raceId, string sessionId)
        {
            try
            {
                // Requires a prior successful StartHubConnection, which sets all three.
                if (hubConnection is null || IndirizzoServer is null || Token is null)
                    throw new NullReferenceException("HubConnection is null");

                //Se è il primo gruppo da scaricare o è un evento differente sottoscrivi singolo evento come gruppo di controllo
                if (ManifestazioneId != eventId)
                {
                    // Called only when the event changes; later groups of the same event reuse the
                    // stored time zone.
                    Manifestazione? manifestazione = _apiRequests.LoadEvent(IndirizzoServer, Token, eventId);
                    if (manifestazione is null)
                        throw new NullReferenceException("Token is not valid or EventId is referred to an event that doesn't exist or that is under another container (different HttpClient Uri)");

                    // Old groups must be dropped while ManifestazioneId still holds the previous
                    // event, because UnsubscribeFromHubGroup rejects any eventId other than the
                    // current one. Setting ManifestazioneId first would make every removal fail.
                    ClearHubGroupsAsync(true).Wait();

                    ManifestazioneId = eventId;
                    // Every UTC conversion in the broadcast handlers uses this zone, so it must be
                    // set before any group of the new event is joined.
                    FusoOrarioId = manifestazione.FusoOrario;
                }
                string indirizzoGruppo = "";

                // A blank sessionId selects the whole-event group even when raceId is given.
                // Example: raceId 3 and sessionId "Q1" give "<eventId>_3_Q1", while raceId 3 and
                // sessionId "" give just "<eventId>".
                if (string.IsNullOrEmpty(sessionId) || string.IsNullOrWhiteSpace(sessionId))
                    indirizzoGruppo = eventId.ToString();
                else if (raceId is null)
                    throw new NullReferenceException("RaceId is not specified");
                else
                    indirizzoGruppo = eventId.ToString() + "_" + raceId.ToString() + "_" + sessionId;

                // The local list is updated before the server call, so a duplicate (event, race,
                // session) throws here and no second AddToGroup is sent.
                AddHubGroup(raceId, sessionId);
                try
                {
                    hubConnection.InvokeAsync("AddToGroup", indirizzoGruppo).Wait();
                }
                catch
                {
                    RemoveHubGroup(raceId, sessionId);
                    throw;
                }

                //Task per aggiornare valori di partenza prima di sottoscrivere evento
                //Sfrutto task per evitare deadlock a causa del monitor ClassificheHandler che viene utilizzato anche per l'elaborazione di eventuali eventi ricevuti
                //dell'evento sottoscritto mentre si sta ancora elaborando l'InvokeAsync
                Task.Run(async () =>
                {
                    await AggiornaValoriPrecedentiSessioneLive();
                });
            }
            catch (Exception ex)
            {
                NotifyMessage(this, new MessageEventArgs("SubscribeToHubGroup: " + ex.GetBaseException().Message, true));
            }
        }

        /// <summary>Stop all communication with the subscribed Hub's group (Sync).</summary>
        /// <param name="eventId">EventId of the event to unsubscribe. Required. </param>
        /// <param name="raceId">RaceId of the race to unsubscribe. Optional, unsubscribe to all sessions of the event if not provided.</param>
        /// <param name="sessionId">SessionId of the session to unsubscribe. Optional, unsubscribe to all sessions of the race if not provided, or all sessions of the event if also race is not provided.</param>
        public void UnsubscribeFromHubGroup(Guid eventId, int? raceId, string sessionId)
        {
            try
            {
                if (hubConnection is null)
                    throw new NullReferenceException("HubConnection is null");

                // Only the current event can be unsubscribed.
                if (ManifestazioneId != eventId)
                    throw new NullReferenceException("No groups subscribed for this EventId yet");

                string indirizzoGruppo = "";

                if (string.IsNullOrEmpty(sessionId) || string.IsNullOrWhiteSpace(sessionId))
                    indirizzoGruppo = eventId.ToString();
                else if (raceId is null)
                    throw new NullReferenceException("RaceId is not specified");
                else
                    indirizzoGruppo = eventId.ToString() + "_" + raceId.ToString() + "_" + sessionId;

                // An unknown group throws here, before RemoveFromGroup reaches the server.
                RemoveHubGroup(raceId, sessionId);
                hubConnection.InvokeAsync("RemoveFromGroup", indirizzoGruppo).Wait();

                //Annulla valori precedenti dello stato sessione
                AnnullaValoriPrecedentiSessioneLive();
            }
            catch (Exception ex)
            {
                NotifyMessage(this, new MessageEventArgs("UnsubscribeFromHubGroup: " + ex.GetBaseException().Message, true));
            }
        }

        /// <summary>Return hub connection reference (Sync).</summary>
        /// <returns>Hub connection reference (usually used for sending command to server-to-client method, i.e. SendRegistrazionePassaggio).</returns>
        public HubConnection? GetHubConnection()
        {
            return hubConnection;
        }

        /// <summary>Return a boolean value that represents the current connection state (Sync).</summary>
        /// <returns>Boolean value of HubConnection.State == HubConnectionState.Connected.</returns>
        public bool GetIsHubConnected()
        {
            return IsHubConnected;
        }

        /// <summary>Invoked at Session Startup to initialize and send to subscribing clients the classification of athletes in clear.
        /// +
        /// +For each session that the system subscribes to, the method creates an object that will host the classification throughout the duration of the race.
        /// +With the ordered and cleared classification arriving to the client, it is possible to start associating any other data sent (crossing, the marking of the swim stage, etc.) to the NationalTag and start processing and aggregative operations (Heat, Stage), and supplemental data (Runner, Team).</summary>
        public void InitializeSessionStandings()
        {
            // Sends the current standings snapshot. Nothing is sent before a connection exists and
            // an event is subscribed.
            if (hubConnection is not null && ManifestazioneId is not null)
            {
                NotifySessionStandings(this, _classificheHandler.GetClassifica().Classifica.ToArray());
            }
        }

        #endregion

        #region Async

        /// <summary>Start connection to the Hub server (Async)</summary>
        /// <param name="httpUri">HttpClient's Uri of the server.</param>
        /// <param name="token">Token used to log into Hub (provided by ApiLogin method).</param>
        public async Task StartHubConnectionAsync(string httpUri, string token)
        {
            try
            {
                //Azzera attuali riferimenti all'Hub
                await ClearHubConnectionAsync(false);

                NotifyHubConnection(this, TipoHubConnectionState.Connecting);
                //Login sull'Hub
                LoginToHubSignalR(httpUri, token);

                if (hubConnection is not null)
                {
                    IndirizzoServer = httpUri;
                    Token = token;

                    hubConnection.Reconnecting += HubConnection_Reconnecting;
                    hubConnection.Reconnected += HubConnection_Reconnected;
                    hubConnection.Closed += HubConnection_Closed;

                    //Sottoscrivi agli eventi dell'hub
                    SubscribeToHubEvents();

                    //avvio connessione
                    await hubConnection.StartAsync();
                    NotifyHubConnection(this, (TipoHubConnectionState)hubConnection.State);
                    IsHubConnected = (hubConnection.State == HubConnectionState.Connected);
                }
                else
                {
                    throw new NullReferenceException("HubConnection is null");
                }
            }
            catch (Exception ex)
            {
                IsHubConnected = false;
                NotifyMessage(this, new MessageEventArgs("StartHubConnection: " + ex.GetBaseException().Message, true));
            }
        }

        /// <summary>Stop Hub connection (Async).</summary>
        public async Task StopHubConnectionAsync()
        {
            try
            {
                if (hubConnection is null)
                    throw new NullReferenceException("HubConnection is null");

                await hubConnection.StopAsync();
            }
            catch (Exception ex)
            {
                NotifyMessage(this, new MessageEventArgs("StopHubConnection: " + ex.GetBaseException().Message, true));
            }
        }

        /// <summary>Start to receive data by subscribing to an Hub's groups accordingly to event, race (optional) and session (optional)</summary>
        /// <param name="eventId">EventId of the event to subscribe. Required. </param>
        /// <param name="raceId">RaceId of the race to subscribe. Optional, subscribe to all sessions of the event if not provided.</param>
        /// <param name="sessionId">SessionId of the session to subscribe. Optional, subscribe to all sessions of the race if not provided, or all sessions of the event if also race is not provided.</param>
        public async Task SubscribeToHubGroupAsync(Guid eventId, int? raceId, string sessionId)
        {
            try
            {
                if (hubConnection is null || IndirizzoServer is null || Token is null)
                    throw new NullReferenceException("HubConnection is null");

                //Se è il primo gruppo da scaricare o è un evento differente sottoscrivi singolo evento come gruppo di controllo
                if (ManifestazioneId != eventId)
                {
                    Manifestazione? manifestazione = await _apiRequests.LoadEventAsync(IndirizzoServer, Token, eventId, false);
                    if (manifestazione is null)
                        throw new NullReferenceException("Token is not valid or EventId is referred to an event that doesn't exist or that is under another container (different HttpClient Uri)");

                    await ClearHubGroupsAsync(false);

                    ManifestazioneId = eventId;
                    FusoOrarioId = manifestazione.FusoOrario;
                }
                string indirizzoGruppo = "";

                if (string.IsNullOrEmpty(sessionId) || string.IsNullOrWhiteSpace(sessionId))
                    indirizzoGruppo = eventId.ToString();
                else if (raceId is null)
                    throw new NullReferenceException("RaceId is not specified");
                else
                    indirizzoGruppo = eventId.ToString() + "_" + raceId.ToString() + "_" + sessionId;

                AddHubGroup(raceId, sessionId);
                try
                {
                    await hubConnection.InvokeAsync("AddToGroup", indirizzoGruppo);
                }
                catch
                {
                    RemoveHubGroup(raceId, sessionId);
                    throw;
                }

                //Task per aggiornare valori di partenza in modo asincrono
                await AggiornaValoriPrecedentiSessioneLive();
            }
            catch (Exception ex)
            {
                NotifyMessage(this, new MessageEventArgs("SubscribeToHubGroup: " + ex.GetBaseException().Message, true));
            }
        }

        /// <summary>Stop all communication with the subscribed Hub's group (Async).</summary>
        /// <param name="eventId">EventId of the event to unsubscribe. Required. </param>
        /// <param name="raceId">RaceId of the race to unsubscribe. Optional, unsubscribe to all sessions of the event if not provided.</param>
        /// <param name="sessionId">SessionId of the session to unsubscribe. Optional, unsubscribe to all sessions of the race if not provided, or all sessions of the event if also race is not provided.</param>
        public async Task UnsubscribeFromHubGroupAsync(Guid eventId, int? raceId, string sessionId)
        {
            try
            {
                if (hubConnection is null)
                    throw new NullReferenceException("HubConnection is null");

                if (ManifestazioneId != eventId)
                    throw new NullReferenceException("No groups subscribed for this EventId yet");

                string indirizzoGruppo = "";

                if (string.IsNullOrEmpty(sessionId) || string.IsNullOrWhiteSpace(sessionId))
                    indirizzoGruppo = eventId.ToString();
                else if (raceId is null)
                    throw new NullReferenceException("RaceId is not specified");
                else
                    indirizzoGruppo = eventId.ToString() + "_" + raceId.ToString() + "_" + sessionId;

                RemoveHubGroup(raceId, sessionId);
                await hubConnection.InvokeAsync("RemoveFromGroup", indirizzoGruppo);

                //Annulla valori precedenti dello stato sessione
                AnnullaValoriPrecedentiSessioneLive();
            }
            catch (Exception ex)
            {
                NotifyMessage(this, new MessageEventArgs("UnsubscribeFromHubGroup: " + ex.GetBaseException().Message, true));
            }
        }
        /// <summary>Return hub connection reference (Async).</summary>
        /// <returns>Hub connection reference (usually used for sending command to server-to-client method, i.e. SendRegistrazionePassaggio).</returns>
        public async Task<HubConnection?> GetHubConnectionAsync()
        {
            // Runs the synchronous getter on the thread pool; the result is the same reference.
            return await Task.Run(() =>
            {
                return GetHubConnection();
            });
        }

        /// <summary>Return a boolean value that represents the current connection state (Async).</summary>
        /// <returns>Boolean value of HubConnection.State == HubConnectionState.Connected.</returns>
        public async Task<bool> GetIsHubConnectedAsync()
        {
            return await Task.Run(() =>
            {
                return GetIsHubConnected();
            });
        }

        /// <summary>Invoked at Session Startup to initialize and send to subscribing clients the classification of athletes in clear (Async).
        /// +
        /// +For each session that the system subscribes to, the method creates an object that will host the classification throughout the duration of the race.
        /// +With the ordered and cleared classification arriving to the client, it is possible to start associating any other data sent (crossing, the marking of the swim stage, etc.) to the NationalTag and start processing and aggregative operations (Heat, Stage), and supplemental data (Runner, Team).</summary>
        public async Task InitializeSessionStandingsAsync()
        {
            await Task.Run(() =>
            {
                InitializeSessionStandings();
            });
        }
        #endregion

        #endregion

        #region Private methods
        #region Sync

        //Login sull'Hub
        private void LoginToHubSignalR(string httpUri, string token)
        {
            try
            {
                // A blank or invalid token fails before any connection object is created, leaving
                // hubConnection as it was cleared.
                if (string.IsNullOrEmpty(token) || string.IsNullOrWhiteSpace(token) || !_utilityClass.IsTokenValid(token))
                    throw new Exception("Token is not valid");

                if (!_utilityClass.IsUriValid(httpUri))
                    throw new Exception("HttpClient Uri not valid or not allowed to share data");

                // httpUri must have no trailing slash; "…/" would give "…//livetiming".
                var urlHub = $"{httpUri}/livetiming";
                hubConnection = new HubConnectionBuilder()
                    .WithUrl(urlHub, options =>
                    {
                        // The same token is returned on every negotiation, including automatic
                        // reconnects, so it must stay valid for the whole session.
                        options.AccessTokenProvider = () => Task.FromResult<string?>(token);
                    })
                    .WithAutomaticReconnect()
                    .AddMessagePackProtocol()
                    .Build();
            }
            catch (Exception)
            {
                throw;
            }
        }

        //Sottoscrivi agli eventi dell'hub
        private void SubscribeToHubEvents()
        {
            if (hubConnection is not null)
            {
                //Stato sessioni
                hubConnection.On<int, string, TipoStatoSessioneEnum>("BroadcastStatoSessioni", AggiornaStatoSessione);

                //Ultimo orario di start
                hubConnection.On<DateTime?>("BroadcastOrarioStart", RicevutoOrarioStart);
                hubConnection.On<DateTime?>("BroadcastOrarioBandieraScacchi", RicevutoOrarioBandieraScacchi);

                //Passaggi
                hubConnection.On<Transito>("BroadcastTransito", RicevutoTransito);

                //Nota
                hubConnection.On<int>("BroadcastVariazioneCronologico", VariazioneCronologico);
                hubConnection.On<Nota>("BroadcastNota", RicevutaNota);
                hubConnection.On("BroadcastVariazioneNoteAggiornate", VariazioneNote);

                //Classifiche
                hubConnection.On("BroadcastInizializzaClassifica", InizializzaClassifica);
                hubConnection.On("BroadcastResetClassifica", ResetClassifica);
                hubConnection.On<RigaClassifica, bool>("BroadcastAggiornaClassifica", AggiornaClassifica);
            }
        }

        //Azzera Hub
        private async Task ClearHubConnectionAsync(bool fromStop, bool fromSync = false)
        {
            //Se è in corso una connessione precedente effettua la disconnessione e resetta la variabile.
            if (hubConnection is not null)
            {
                // Handlers are detached before disposing, so the Closed raised by the dispose does
                // not run HubConnection_Closed and re-enter this method.
                hubConnection.Closed -= HubConnection_Closed;
                hubConnection.Reconnected -= HubConnection_Reconnected;
                hubConnection.Reconnecting -= HubConnection_Reconnecting;

                //Bisogna fare in modo che fromStop sia true, se il client si è disconnesso da solo in modo da non chiamare StopAsync() che scatenerebbe eccezione
                if (!fromStop)
                {
                    if (fromSync)
                        hubConnection.DisposeAsync().AsTask().Wait();
                    else
                        await hubConnection.DisposeAsync();
                }

                hubConnection = null;

                ManifestazioneId = null;
                IndirizzoServer = null;
                Token = null;
                FusoOrarioId = null;
                // Groups are cleared locally only; SignalR drops a connection from its groups when
                // the connection ends.
                GruppiSignalRSottoscritti.Clear();
            }
        }

        //Azzera Hub Group
        private async Task ClearHubGroupsAsync(bool fromSync = false)
        {
            if (ManifestazioneId is not null)
            {
                // FindAll returns a new list, so the unsubscribe calls below can remove entries
                // from GruppiSignalRSottoscritti without disturbing this loop.
                List<GruppoSignalR> gruppiEvento = GruppiSignalRSottoscritti.FindAll(g => g.ManifestazioneId == ManifestazioneId.Value);
                foreach (GruppoSignalR gruppoEvento in gruppiEvento)
                {
                    if (fromSync)
                        UnsubscribeFromHubGroup(ManifestazioneId.Value, gruppoEvento.GaraId, gruppoEvento.SessioneId);
                    else
                        await UnsubscribeFromHubGroupAsync(ManifestazioneId.Value, gruppoEvento.GaraId, gruppoEvento.SessioneId);
                }
            }
        }

        private void AddHubGroup(int? garaId, string sessioneId)
        {
            // Without a current event the list is left untouched and nothing is thrown.
            if (ManifestazioneId is not null)
            {
                GruppoSignalR? gruppo = GruppiSignalRSottoscritti.FirstOrDefault(g => g.ManifestazioneId == ManifestazioneId.Value && g.GaraId == garaId && g.SessioneId == sessioneId);
                if (gruppo is null)
                {
                    GruppiSignalRSottoscritti.Add(new GruppoSignalR { ManifestazioneId = ManifestazioneId.Value, GaraId = garaId, SessioneId = sessioneId });
                }
                else
                    throw new Exception("Group already subscribed for this EventId");
            }
        }

        private void RemoveHubGroup(int? garaId, string sessioneId)
        {
            if (ManifestazioneId is not null)
            {
                GruppoSignalR? gruppo = GruppiSignalRSottoscritti.FirstOrDefault(g => g.ManifestazioneId == ManifestazioneId.Value && g.GaraId == garaId && g.SessioneId == sessioneId);
                if (gruppo is not null)
                {
                    GruppiSignalRSottoscritti.Remove(gruppo);
                }
                else
                    throw new Exception("Group not yet subscribed for this EventId");
            }
        }

        private void AnnullaValoriPrecedentiSessioneLive()
        {
            StatoSessioneLivePrecedente = null;
            OrarioStartPrecedente = null;

            _classificheHandler.ResetClassifica();
        }
        #endregion

        #region Events methods
        /// <summary>
        /// The exception can be null when the reconnect was not caused by an error, which gives an
        /// empty message tail.
        /// </summary>
        private Task HubConnection_Reconnecting(Exception? ex)
        {
            IsHubConnected = false;
            NotifyHubConnection(this, TipoHubConnectionState.Reconnecting);
            NotifyMessage(this, new MessageEventArgs("HubConnection_Reconnecting: " + ex?.GetBaseException().Message, true));
            return Task.CompletedTask;
        }

        private Task HubConnection_Reconnected(string? arg)
        {
            IsHubConnected = true;
            NotifyHubConnection(this, TipoHubConnectionState.Connected);
            NotifyMessage(this, new MessageEventArgs("HubConnection_Reconnected: " + arg, true));
            return Task.CompletedTask;
        }

        private Task HubConnection_Closed(Exception? ex)
        {
            IsHubConnected = false;
            NotifyHubConnection(this, TipoHubConnectionState.Disconnected);
            NotifyMessage(this, new MessageEventArgs("HubConnection_Closed: " + ex?.GetBaseException().Message, true));

            // The connection is already closed, so fromStop is true and dispose is skipped. That
            // path never awaits, so the task is already complete and Wait returns at once.
            ClearHubConnectionAsync(true).Wait();
            return Task.CompletedTask;
        }
        #endregion

        #region Metodi Server To Client

        private void AggiornaStatoSessione(int garaId, string sessioneId, TipoStatoSessioneEnum stato)
        {
            StatoSessione statoSessione = new StatoSessione()
            {
                GaraId = garaId,
                SessioneId = sessioneId,
                Stato = stato
            };

            NotifySessionState(this, statoSessione);
        }

        /// <summary>
        /// Seeds the previous live state, start time and standings from a server snapshot without
        /// raising any notification. A later broadcast that repeats these values is then not
        /// reported as a change.
        /// </summary>
        private async Task AggiornaValoriPrecedentiSessioneLive()
        {
            //Se connessione hub è attiva e ci si è connessi a corrente evento, effettuo richiesta classifica per aggiornare stato sessione
            //effettua invoke per avere i dati
            if (hubConnection is not null && ManifestazioneId is not null)
            {
                // Returns the server's in-progress standings for the whole event. This requires
                // the hub to expose "GetClassifica".
                ClassificaSessioneInCorso classificaInCorso = await hubConnection.InvokeAsync<ClassificaSessioneInCorso>("GetClassifica", ManifestazioneId.Value);

                //Controlla eventuale variazione dello stato
                if (classificaInCorso.DurataSessione is not null)
                {
                    TipoStatoSessioneLiveEnum? newStatoSessioneLive = _utilityClass.TipoStatoSessioneLiveDaClassifica(classificaInCorso.DurataSessione.StatoCronometraggio, classificaInCorso.DurataSessione.StatoPista);
                    if (newStatoSessioneLive != StatoSessioneLivePrecedente)
                    {
                        StatoSessioneLivePrecedente = newStatoSessioneLive;
                    }
                }

                if (classificaInCorso.Sessione is not null && classificaInCorso.Sessione.Sessione is not null)
                {
                    //Controlla eventuale variazione dell'orario di Start
                    //imposta ultimo orario river
                    if (classificaInCorso.Sessione.Sessione.OrarioStart is not null)
                    {
                        // DateTime equality compares ticks only, so Kind does not affect the
                        // comparison below. The value is wall-clock time in the event's zone, and
                        // CustomToUniversalTime converts it using FusoOrarioId.
                        DateTime orarioStart = DateTime.SpecifyKind(classificaInCorso.Sessione.Sessione.OrarioStart.Value, DateTimeKind.Unspecified);
                        if (orarioStart != OrarioStartPrecedente)
                        {
                            OrarioStartPrecedente = orarioStart;
                        }
                    }
                }

                if (classificaInCorso.Classifica is not null)
                {
                    // Standings are stored without notification; clients receive them with
                    // InitializeSessionStandings or the next broadcast.
                    _classificheHandler.SetClassifica(classificaInCorso.Classifica);
                }
            }
        }

        private void InizializzaClassifica()
        {
            if (hubConnection is not null && ManifestazioneId is not null)
            {
                // Subscribers receive a fresh array each time, so later updates do not alter what
                // was already sent.
                _classificheHandler.InizializzaClassifica();
                NotifySessionStandings(this, _classificheHandler.GetClassifica().Classifica.ToArray());
            }
        }

        private void ResetClassifica()
        {
            if (hubConnection is not null && ManifestazioneId is not null)
            {
                // Standings are pushed after a reset too, so clients see the emptied list.
                _classificheHandler.ResetClassifica();
                NotifySessionStandings(this, _classificheHandler.GetClassifica().Classifica.ToArray());
            }
        }

        //Variazioni dati dalla classifica
        //NOTA: evento lanciato 6-7 volte consecutive, una per proprietà cambiata (stato.... non serve trasmettere dati di sto tipo)
        private void AggiornaClassifica(RigaClassifica rigaClassifica, bool inviaAggiornamentoRisultati)
        {
            // Broadcasts arriving before an event is subscribed are ignored.
            if (hubConnection is not null && ManifestazioneId is not null)
            {
                _classificheHandler.AggiornaRigaClassifica(rigaClassifica);

                // The row is always applied, but standings are pushed only when the server flags
                // it. A burst of row updates then yields one notification.
                if (inviaAggiornamentoRisultati)
                    NotifySessionStandings(this, _classificheHandler.GetClassifica().Classifica.ToArray());
            }
        }

        private void RicevutoOrarioStart(DateTime? orarioStart)
        {
            if (orarioStart is not null)
            {
                DateTime orario = DateTime.SpecifyKind(orarioStart.Value, DateTimeKind.Unspecified);

                // A start time equal to the seeded one is not reported again.
                if (orario != OrarioStartPrecedente)
                {
                    OrarioStart os = new OrarioStart()
                    {
                        Orario = orario,
                        OrarioUTC = _utilityClass.CustomToUniversalTime(orario, FusoOrarioId)
                    };
                    NotifySessionStartTime(this, os);

                    //E la prima volta che scatta è il via, quindi stato Bandiera Verde
                    if (StatoSessioneLivePrecedente is null)
                    {
                        TipoStatoSessioneLiveEnum statoSessioneLive = TipoStatoSessioneLiveEnum.BandieraVerde;
                        StatoSessioneLive ssl = new StatoSessioneLive()
                        {
                            Orario = os.Orario,
                            OrarioUTC = os.OrarioUTC,
                            Stato = statoSessioneLive
                        };

                        NotifyLiveSessionState(this, ssl);
                        StatoSessioneLivePrecedente = statoSessioneLive;
                    }
                    else
                    {
                        //Non è il via, quindi invio solo un segnalazione di cambiamento dati
                        NotifyLiveSessionStateChange(this, EventArgs.Empty);
                    }
                }
            }
        }

        private void RicevutoOrarioBandieraScacchi(DateTime? orarioBandieraScacchi)
        {
            if (orarioBandieraScacchi is not null)
            {
                DateTime orario = DateTime.SpecifyKind(orarioBandieraScacchi.Value, DateTimeKind.Unspecified);

                // Reported once per state; further checkered-flag times are dropped while the
                // state is already BandieraScacchi.
                if (StatoSessioneLivePrecedente != TipoStatoSessioneLiveEnum.BandieraScacchi)
                {
                    TipoStatoSessioneLiveEnum statoSessioneLive = TipoStatoSessioneLiveEnum.BandieraScacchi;
                    StatoSessioneLive ssl = new StatoSessioneLive()
                    {
                        Orario = orario,
                        OrarioUTC = _utilityClass.CustomToUniversalTime(orario, FusoOrarioId),
                        Stato = statoSessioneLive
                    };

                    NotifyLiveSessionState(this, ssl);
                    StatoSessioneLivePrecedente = statoSessioneLive;
                }
            }
        }

        private void RicevutoTransito(Transito transito)
        {
            DateTime orario = DateTime.SpecifyKind(transito.Orario, DateTimeKind.Unspecified);
            // The received object is changed in place, so subscribers get the local time and its
            // UTC conversion.
            transito.Orario = orario;
            transito.OrarioUTC = _utilityClass.CustomToUniversalTime(orario, FusoOrarioId);

            NotifySessionPassings(this, transito);
        }

        /// <summary>
        /// Only the entrant id is forwarded; the client must fetch the changed passings itself.
        /// </summary>
        private void VariazioneCronologico(int iscrittoId)
        {
            //Solo variazione arrivi, spetta al client andare a gestire questa indicazione
            NotifySessionPassingsChange(this, iscrittoId);
        }

        private void RicevutaNota(Nota nota)
        {
            DateTime orario = DateTime.SpecifyKind(nota.Orario, DateTimeKind.Unspecified);
            // The note's time is stored as Unspecified wall-clock time in the event's zone and
            // converted with FusoOrarioId, like passings.
            nota.Orario = orario;
            nota.OrarioUTC = _utilityClass.CustomToUniversalTime(orario, FusoOrarioId);

            //Notifica variazione stato
            if (nota.Stato is not null)
            {
                TipoStatoSessioneLiveEnum? newStatoSessioneLive = _utilityClass.TipoStatoSessioneLiveDaNote(nota.Stato.Value);

                // Only a change of live state is notified; notes with no state, or with the
                // current one, raise nothing here.
                if (StatoSessioneLivePrecedente != newStatoSessioneLive)
                {
                    StatoSessioneLive ssl = new StatoSessioneLive()
                    {
                        Orario = nota.Orario,
                        OrarioUTC = nota.OrarioUTC,
                        Stato = newStatoSessioneLive.Value
                    };

                    NotifyLiveSessionState(this, ssl);
                    StatoSessioneLivePrecedente = newStatoSessioneLive;
                }
            }
        }

        private void VariazioneNote()
        {
            //Solo variazione note, spetta al client andare a gestire questa indicazione
            NotifyLiveSessionStateChange(this, EventArgs.Empty);
        }
        #endregion

        #endregion
    }
}
