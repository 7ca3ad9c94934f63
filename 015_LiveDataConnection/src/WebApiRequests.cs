/*
 * Wraps a remote HTTP API: it gets a bearer token by posting login details, then uses that token
 * to fetch events, race entrants, sessions, results, passings, live session states, weather and
 * time-zone data for an event. Each synchronous method runs its async counterpart on a thread-pool
 * task with fromSyncMethod set to true. The async method then rethrows, and the wrapper catches
 * the error, raises NotifyMessage and returns null. Called directly, the async methods raise the
 * event themselves and return null. Every async method first checks the URI through the utility
 * object and opens a fresh HttpClient. Every load method then attaches the token and checks the
 * ApiResponse envelope. The token from GetToken or GetTokenAsync must be passed into the load
 * methods.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Json;
using System.Threading.Tasks;

namespace LiveDataConnection
{
    /// <summary>
    /// Every public method reports failure in one way: it returns null and raises NotifyMessage
    /// with the error text. Callers that need the reason must subscribe to the event, because no
    /// exception escapes these methods.
    /// </summary>
    internal class WebApiRequests : Interfaces.IWebApiRequests
    {
        /// <summary>
        /// Created once in the constructor and shared by all methods. It checks URIs and tokens,
        /// converts local times to UTC, and maps note states to live session states.
        /// </summary>
        private readonly Interfaces.IUtilityClass _utilityClass;


        /// <summary>
        /// Starts with an empty delegate, so the Invoke calls in the catch blocks never meet a null
        /// handler, even with no subscribers.
        /// </summary>
        public event EventHandler<Events.MessageEventArgs> NotifyMessage = delegate { };

        public WebApiRequests()
        {
            _utilityClass = new UtilityClass();
        }

        /// <summary>
        /// Blocks until the login finishes. It returns the token string, or null after raising
        /// NotifyMessage when the URI check, the HTTP call or the login result fails.
        /// </summary>
        public string GetToken(string httpUri, string userName, string password)
        {
            try
            {
                // Task.Run moves the async work onto the thread pool before blocking. .Result
                // surfaces a failure wrapped in an AggregateException, which the catch below
                // handles.
                return Task.Run(async () => { return await GetTokenAsync(httpUri, userName, password, true); }).Result;
            }
            catch (Exception e)
            {
                // Only this catch reports the error on the sync path, because the async method was
                // told to rethrow instead of notifying.
                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));
                return null;
            }
        }

        /// <summary>
        /// Returns the single event whose ManifestazioneId matches, or null when none matches or
        /// any step fails.
        /// </summary>
        public Models.Manifestazione LoadEvent(string httpUri, string token, Guid manifestazioneId)
        {
            try
            {
                return Task.Run(async () => { return await LoadEventAsync(httpUri, token, manifestazioneId, true); }).Result;
            }
            catch (Exception e)
            {
                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));
                return null;
            }
        }

        /// <summary>
        /// Returns every event of the container that the URI resolves to. It returns null on
        /// failure, or when the server sends no list.
        /// </summary>
        public Models.Manifestazione[] LoadEvents(string httpUri, string token)
        {
            try
            {
                return Task.Run(async () => { return await LoadEventsAsync(httpUri, token, true); }).Result;
            }
            catch (Exception e)
            {
                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));
                return null;
            }
        }

        /// <summary>
        /// Blocking form of the entrants lookup for one race of one event.
        /// </summary>
        public Models.IscrittiGara LoadEventRaceEntrants(string httpUri, string token, Guid manifestazioneId, int garaId)
        {
            try
            {
                return Task.Run(async () => { return await LoadEventRaceEntrantsAsync(httpUri, token, manifestazioneId, garaId, true); }).Result;
            }
            catch (Exception e)
            {
                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));
                return null;
            }
        }

        /// <summary>
        /// With garaId left null, the async call asks for the sessions of the whole event instead
        /// of one race.
        /// </summary>
        public Models.SessioniManifestazione LoadEventSessions(string httpUri, string token, Guid manifestazioneId, int? garaId = null)
        {
            try
            {
                return Task.Run(async () => { return await LoadEventSessionsAsync(httpUri, token, manifestazioneId, garaId, true); }).Result;
            }
            catch (Exception e)
            {
                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));
                return null;
            }
        }

        /// <summary>
        /// Blocking form of the results lookup for one session, identified by event, race and
        /// session id.
        /// </summary>
        public Models.RisultatiSessione LoadEventSessionResults(string httpUri, string token, Guid manifestazioneId, int garaId, string sessioneId)
        {
            try
            {
                return Task.Run(async () => { return await LoadEventSessionResultsAsync(httpUri, token, manifestazioneId, garaId, sessioneId, true); }).Result;
            }
            catch (Exception e)
            {
                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));
                return null;
            }
        }

        /// <summary>
        /// With iscrittoId left null, the passings of all entrants in the session are requested.
        /// </summary>
        public Models.TransitiSessione LoadEventSessionPassings(string httpUri, string token, Guid manifestazioneId, int garaId, string sessioneId, int? iscrittoId = null)
        {
            try
            {
                return Task.Run(async () => { return await LoadEventSessionPassingsAsync(httpUri, token, manifestazioneId, garaId, sessioneId, iscrittoId, true); }).Result;
            }
            catch (Exception e)
            {
                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));
                return null;
            }
        }

        /// <summary>
        /// Returns the timeline of flag states for a session. It returns null if the session is
        /// neither in progress nor finished, or if any request fails.
        /// </summary>
        public Models.StatiSessioneLive LoadEventLiveSessionStates(string httpUri, string token, Guid manifestazioneId, int garaId, string sessioneId)
        {
            try
            {
                return Task.Run(async () => { return await LoadEventLiveSessionStatesAsync(httpUri, token, manifestazioneId, garaId, sessioneId, true); }).Result;
            }
            catch (Exception e)
            {
                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));
                return null;
            }
        }

        /// <summary>
        /// Blocking form of the weather lookup for one session.
        /// </summary>
        public Models.MeteoSessione LoadEventSessionWeather(string httpUri, string token, Guid manifestazioneId, int garaId, string sessioneId)
        {
            try
            {
                return Task.Run(async () => { return await LoadEventSessionWeatherAsync(httpUri, token, manifestazioneId, garaId, sessioneId, true); }).Result;
            }
            catch (Exception e)
            {
                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));
                return null;
            }
        }

        /// <summary>
        /// Returns the time-zone details for the event's configured zone. It also returns null when
        /// the event is not found or has no zone set.
        /// </summary>
        public Models.FusoOrario LoadEventTimeZoneInfo(string httpUri, string token, Guid manifestazioneId)
        {
            try
            {
                return Task.Run(async () => { return await LoadEventTimeZoneInfoAsync(httpUri, token, manifestazioneId, true); }).Result;
            }
            catch (Exception e)
            {
                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));
                return null;
            }
        }

        /// <summary>
        /// The login payload carries the credentials, the base URI, and the public and local IP
        /// addresses of this machine. No token is needed beforehand; this is where the token comes
        /// from.
        /// </summary>
        public async Task<string> GetTokenAsync(string httpUri, string userName, string password, bool fromSyncMethod = false)
        {
            string result;

            try
            {
                string message = "";

                // A rejected URI stops the call before any network traffic, and the exception text
                // names the method.
                if (!_utilityClass.IsUriValid(httpUri))
                {
                    message = "HttpClient Uri not valid or not allowed to share data";

                    throw new Exception("*** Unable to locate the current Uri " + httpUri + " (GetTokenAsync) | " + message);
                }

                // A new client per call, disposed when the using block ends. Request URLs below
                // are built as absolute strings from httpUri rather than relative to BaseAddress.
                using (HttpClient client = new HttpClient() { BaseAddress = new Uri(httpUri) })
                {
                    // Both IP helpers return null on any failure, so a missing address does not
                    // block the login; the field is just sent empty.
                    LiveDataConnection.Models.ApiRequests.LoginRequest payloadLogin = new LiveDataConnection.Models.ApiRequests.LoginRequest()
                    {
                        UserName = userName,
                        PassWord = password,
                        UrlContainer = httpUri,
                        ExternalIpAdress = await GetExternalIpAdress(),
                        LocalIpAdress = GetLocalIpAdress(),
                    };

                    // The login endpoint is posted at the base URI plus a fixed path, with the
                    // payload serialized to JSON.
                    HttpResponseMessage response = await client.PostAsJsonAsync(httpUri + "/api/user/loginClientEsterno", payloadLogin);

                    // A non-2xx status throws HttpRequestException here, which the catch turns
                    // into a notification or a rethrow.
                    response.EnsureSuccessStatusCode();

                    Models.ApiRequests.ApiResponse<Models.ApiRequests.LoginResult> apiResponse = await response.Content.ReadFromJsonAsync<Models.ApiRequests.ApiResponse<Models.ApiRequests.LoginResult>>();

                    // Only a parsed envelope whose inner Result reports IsSuccess true yields a
                    // token. A 2xx reply with a failed login still lands in the else branch.
                    if (apiResponse != null && apiResponse?.Result?.IsSuccess == true)
                    {
                        result = apiResponse.Result.Token;
                    }
                    else
                    {
                        // Uses the server's own message when an envelope came back. Otherwise the
                        // fallback text names both likely causes.
                        message = apiResponse != null ? apiResponse.Message : "Request response is null or Number of connections allowed to user exceeded";

                        throw new Exception("*** Unable to load the data (GetTokenAsync) | " + message);                        
                    }
                }
            }
            catch (Exception e)
            {
                // On the sync path the exception goes back to the wrapper, so each failure is
                // reported exactly once.
                if (fromSyncMethod) { throw e; }

                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));

                result = null;
            }

            return result;
        }

        /// <summary>
        /// Makes two requests: it resolves the container that owns the base URI, then lists that
        /// container's events and picks the requested one.
        /// </summary>
        public async Task<Models.Manifestazione> LoadEventAsync(string httpUri, string token, Guid manifestazioneId, bool fromSyncMethod = false)
        {
            Models.Manifestazione result;

            try
            {
                string message = "";

                if (!_utilityClass.IsUriValid(httpUri))
                {
                    message = "HttpClient Uri not valid or not allowed to share data";

                    throw new Exception("*** Unable to locate the current Uri " + httpUri + " (LoadEventAsync) | " + message);
                }

                using (HttpClient client = new HttpClient() { BaseAddress = new Uri(httpUri) })
                {
                    // Throws before any request if the token is empty or fails IsTokenValid. That
                    // failure is handled by the catch like any other error.
                    SetTokenExternalClientRequestAsync(client, token, "LoadEventAsync");

                    // The base URI is sent both as the host and as the uri query value, so the
                    // server can look up which container the address belongs to.
                    Models.ApiRequests.ApiResponse<Models.Contenitore> apiContainerResponse = await client.GetFromJsonAsync<Models.ApiRequests.ApiResponse<Models.Contenitore>>(new Uri(httpUri + "/api/contenitore?uri=" + httpUri));

                    // A missing container Result is treated as a failure here. Without this check,
                    // ContenitoreId on the next line could not be read.
                    if (apiContainerResponse == null || (apiContainerResponse != null && (!apiContainerResponse.IsSuccessStatusCode || apiContainerResponse.Result == null)))
                    {
                        message = apiContainerResponse != null ? apiContainerResponse.Message : "Request result is null";

                        throw new Exception("*** Unable to locate the current Uri " + httpUri + " (LoadEventAsync) | " + message);
                    }

                    // The event list request is built from the container id returned above, as
                    // {base}/api/manifestazione/{ContenitoreId}.
                    Models.ApiRequests.ApiResponse<IEnumerable<Models.Manifestazione>> apiEventResponse = await client.GetFromJsonAsync<Models.ApiRequests.ApiResponse<IEnumerable<Models.Manifestazione>>>(new Uri(httpUri + "/api/manifestazione" + "/" + apiContainerResponse?.Result.ContenitoreId));

                    // Only the envelope status is checked. A successful reply with a null Result
                    // falls through, and the method returns null without notifying.
                    if (apiEventResponse == null || (apiEventResponse != null && !apiEventResponse.IsSuccessStatusCode))
                    {
                        message = apiEventResponse != null ? apiEventResponse.Message : "Request result is null";

                        throw new Exception("*** Unable to load the data (LoadEventAsync) | " + message);
                    }

                    // FirstOrDefault yields null when no event has the requested id, so an unknown
                    // id is not reported as an error.
                    result = apiEventResponse?.Result?.FirstOrDefault(m => m.ManifestazioneId == manifestazioneId);
                };
            }
            catch (Exception e)
            {
                if (fromSyncMethod) { throw e; }

                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));

                result = null;
            }

            return result;
        }

        /// <summary>
        /// Same two-step container and event lookup as LoadEventAsync, but it returns the whole
        /// list for the container.
        /// </summary>
        public async Task<Models.Manifestazione[]> LoadEventsAsync(string httpUri, string token, bool fromSyncMethod = false)
        {
            Models.Manifestazione[] result;

            try
            {
                string message = "";

                if (!_utilityClass.IsUriValid(httpUri))
                {
                    message = "HttpClient Uri not valid or not allowed to share data";

                    throw new Exception("*** Unable to locate the current Uri " + httpUri + " (LoadEventsAsync) | " + message);
                }

                using (HttpClient client = new HttpClient() { BaseAddress = new Uri(httpUri) })
                {
                    // Token check and bearer header, as in the other load methods. A bad token
                    // aborts before the container request.
                    SetTokenExternalClientRequestAsync(client, token, "LoadEventsAsync");

                    Models.ApiRequests.ApiResponse<Models.Contenitore> apiContainerResponse = await client.GetFromJsonAsync<Models.ApiRequests.ApiResponse<Models.Contenitore>>(new Uri(httpUri + "/api/contenitore?uri=" + httpUri));

                    // Stops when the container cannot be resolved, since its id is needed for the
                    // event list URL.
                    if (apiContainerResponse == null || (apiContainerResponse != null && (!apiContainerResponse.IsSuccessStatusCode || apiContainerResponse.Result == null)))
                    {
                        message = apiContainerResponse != null ? apiContainerResponse.Message : "Request result is null";

                        throw new Exception("*** Unable to locate the current Uri " + httpUri + " (LoadEventsAsync) | " + message);
                    }

                    Models.ApiRequests.ApiResponse<IEnumerable<Models.Manifestazione>> apiEventResponse = await client.GetFromJsonAsync<Models.ApiRequests.ApiResponse<IEnumerable<Models.Manifestazione>>>(new Uri(httpUri + "/api/manifestazione" + "/" + apiContainerResponse?.Result.ContenitoreId));

                    // A success status with a null Result passes this check and leads to a null
                    // return.
                    if (apiEventResponse == null || (apiEventResponse != null && !apiEventResponse.IsSuccessStatusCode))
                    {
                        message = apiEventResponse != null ? apiEventResponse.Message : "Request result is null";

                        throw new Exception("*** Unable to load the data (LoadEventsAsync) | " + message);
                    }

                    // ToArray copies the enumerable into an array. A null Result makes the
                    // null-conditional chain produce null.
                    result = apiEventResponse?.Result?.ToArray();
                };
            }
            catch (Exception e)
            {
                if (fromSyncMethod) { throw e; }

                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));

                result = null;
            }

            return result;
        }

        /// <summary>
        /// Fetches the entrants of one race in one event in a single request, with no container
        /// lookup.
        /// </summary>
        public async Task<Models.IscrittiGara> LoadEventRaceEntrantsAsync(string httpUri, string token, Guid manifestazioneId, int garaId, bool fromSyncMethod = false)
        {
            try
            {
                string message = "";

                if (!_utilityClass.IsUriValid(httpUri))
                {
                    message = "HttpClient Uri not valid or not allowed to share data";

                    throw new Exception("*** Unable to locate the current Uri " + httpUri + " (LoadEventRaceEntrantsAsync) | " + message);
                }

                using (HttpClient client = new HttpClient() { BaseAddress = new Uri(httpUri) })
                {
                    SetTokenExternalClientRequestAsync(client, token, "LoadEventRaceEntrantsAsync");

                    // URL pattern {base}/api/iscritto/{manifestazioneId}/{garaId}, with the Guid
                    // written in its default hyphenated form.
                    Models.ApiRequests.ApiResponse<Models.IscrittiGara> apiParticipantResponse = await client.GetFromJsonAsync<Models.ApiRequests.ApiResponse<Models.IscrittiGara>>(new Uri(string.Format("{0}{1}/{2}/{3}", httpUri, "/api/iscritto", manifestazioneId, garaId)));

                    // A null envelope or an unsuccessful status becomes an exception carrying the
                    // server message, when one exists.
                    if (apiParticipantResponse == null || (apiParticipantResponse != null && !apiParticipantResponse.IsSuccessStatusCode))
                    {
                        message = apiParticipantResponse != null ? apiParticipantResponse.Message : "Request result is null";

                        throw new Exception("*** Unable to load the data (LoadEventRaceEntrantsAsync) | " + message);
                    }

                    // Returns the payload as sent. It may be null on a successful but empty reply.
                    return apiParticipantResponse?.Result;
                }
            }
            catch (Exception e)
            {
                // Rethrow on the sync path; otherwise notify and return null below.
                if (fromSyncMethod) { throw e; }

                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));

                return null;
            }
        }

        /// <summary>
        /// Chooses between race-level and event-level session lists based on whether garaId has a
        /// value.
        /// </summary>
        public async Task<Models.SessioniManifestazione> LoadEventSessionsAsync(string httpUri, string token, Guid manifestazioneId, int? garaId = null, bool fromSyncMethod = false)
        {
            try
            {
                string message = "";

                if (!_utilityClass.IsUriValid(httpUri))
                {
                    message = "HttpClient Uri not valid or not allowed to share data";

                    throw new Exception("*** Unable to locate the current Uri " + httpUri + " (LoadEventSessionsAsync) | " + message);
                }

                using (HttpClient client = new HttpClient() { BaseAddress = new Uri(httpUri) })
                {
                    SetTokenExternalClientRequestAsync(client, token, "LoadEventSessionsAsync");

                    Models.ApiRequests.ApiResponse<Models.SessioniManifestazione> apiSessionResponse = null;

                    // With garaId 5 the path ends in /{manifestazioneId}/5. Without it, the race
                    // segment is left out and all sessions of the event are requested.
                    if (garaId.HasValue)
                    {
                        apiSessionResponse = await client.GetFromJsonAsync<Models.ApiRequests.ApiResponse<Models.SessioniManifestazione>>(new Uri(string.Format("{0}{1}/{2}/{3}", httpUri, "/api/sessione", manifestazioneId, garaId)));
                    }
                    else
                    {
                        apiSessionResponse = await client.GetFromJsonAsync<Models.ApiRequests.ApiResponse<Models.SessioniManifestazione>>(new Uri(string.Format("{0}{1}/{2}", httpUri, "/api/sessione", manifestazioneId)));
                    }

                    // The same envelope check applies to both URL forms.
                    if (apiSessionResponse == null || (apiSessionResponse != null && !apiSessionResponse.IsSuccessStatusCode))
                    {
                        message = apiSessionResponse != null ? apiSessionResponse.Message : "Request result is null";

                        throw new Exception("*** Unable to load the data (LoadEventSessionsAsync) | " + message);
                    }

                    // The payload goes back unchanged to the caller.
                    return apiSessionResponse?.Result;
                }
            }
            catch (Exception e)
            {
                // Rethrow on the sync path; otherwise notify and return null below.
                if (fromSyncMethod) { throw e; }

                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));

                return null;
            }
        }

        /// <summary>
        /// Fetches the results of one session. The session id is a string and is placed into the
        /// path as given.
        /// </summary>
        public async Task<Models.RisultatiSessione> LoadEventSessionResultsAsync(string httpUri, string token, Guid manifestazioneId, int garaId, string sessioneId, bool fromSyncMethod = false)
        {
            try
            {
                string message = "";

                if (!_utilityClass.IsUriValid(httpUri))
                {
                    message = "HttpClient Uri not valid or not allowed to share data";

                    throw new Exception("*** Unable to locate the current Uri " + httpUri + " (LoadEventSessionResultsAsync) | " + message);
                }

                using (HttpClient client = new HttpClient() { BaseAddress = new Uri(httpUri) })
                {
                    SetTokenExternalClientRequestAsync(client, token, "LoadEventSessionResultsAsync");

                    // URL pattern {base}/api/risultato/{manifestazioneId}/{garaId}/{sessioneId}.
                    Models.ApiRequests.ApiResponse<Models.RisultatiSessione> apiSessionResultsResponse = await client.GetFromJsonAsync<Models.ApiRequests.ApiResponse<Models.RisultatiSessione>>(new Uri(string.Format("{0}{1}/{2}/{3}/{4}", httpUri, "/api/risultato", manifestazioneId, garaId, sessioneId)));

                    // Fails on a null envelope or an unsuccessful status, passing on the server
                    // message when there is one.
                    if (apiSessionResultsResponse == null || (apiSessionResultsResponse != null && !apiSessionResultsResponse.IsSuccessStatusCode))
                    {
                        message = apiSessionResultsResponse != null ? apiSessionResultsResponse.Message : "Request result is null";

                        throw new Exception("*** Unable to load the data (LoadEventSessionResultsAsync) | " + message);
                    }

                    // Returns the results payload. It may be null even on success.
                    return apiSessionResultsResponse?.Result;
                }
            }
            catch (Exception e)
            {
                // Rethrow on the sync path; otherwise notify and return null below.
                if (fromSyncMethod) { throw e; }

                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));

                return null;
            }
        }

        /// <summary>
        /// Fetches timing passings for a session, optionally narrowed to one entrant.
        /// </summary>
        public async Task<Models.TransitiSessione> LoadEventSessionPassingsAsync(string httpUri, string token, Guid manifestazioneId, int garaId, string sessioneId, int? iscrittoId = null, bool fromSyncMethod = false)
        {
            try
            {
                string message = "";

                if (!_utilityClass.IsUriValid(httpUri))
                {
                    message = "HttpClient Uri not valid or not allowed to share data";

                    throw new Exception("*** Unable to locate the current Uri " + httpUri + " (LoadEventSessionPassingsAsync) | " + message);
                }

                using (HttpClient client = new HttpClient() { BaseAddress = new Uri(httpUri) })
                {
                    SetTokenExternalClientRequestAsync(client, token, "LoadEventSessionPassingsAsync");

                    Models.ApiRequests.ApiResponse<Models.TransitiSessione> apiSessionPassingsResponse;

                    // With iscrittoId 12, a sixth path segment /12 is appended. Without it, the
                    // passings of all entrants are requested.
                    if (iscrittoId.HasValue)
                    {
                        apiSessionPassingsResponse = await client.GetFromJsonAsync<Models.ApiRequests.ApiResponse<Models.TransitiSessione>>(new Uri(string.Format("{0}{1}/{2}/{3}/{4}/{5}", httpUri, "/api/transito", manifestazioneId, garaId, sessioneId, iscrittoId.Value)));
                    }
                    else
                    {
                        apiSessionPassingsResponse = await client.GetFromJsonAsync<Models.ApiRequests.ApiResponse<Models.TransitiSessione>>(new Uri(string.Format("{0}{1}/{2}/{3}/{4}", httpUri, "/api/transito", manifestazioneId, garaId, sessioneId)));
                    }

                    // The same envelope check covers both URL forms.
                    if (apiSessionPassingsResponse == null || (apiSessionPassingsResponse != null && !apiSessionPassingsResponse.IsSuccessStatusCode))
                    {
                        message = apiSessionPassingsResponse != null ? apiSessionPassingsResponse.Message : "Request result is null";

                        throw new Exception("*** Unable to load the data (LoadEventSessionPassingsAsync) | " + message);
                    }

                    // Returns the passings payload. It may be null even on success.
                    return apiSessionPassingsResponse?.Result;
                }
            }
            catch (Exception e)
            {
                // Rethrow on the sync path; otherwise notify and return null below.
                if (fromSyncMethod) { throw e; }

                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));

                return null;
            }
        }

        /// <summary>
        /// Builds a live flag timeline from the session notes. It adds a synthetic green flag at
        /// session start when needed, collapses repeated note states, and appends a checkered flag
        /// at the recorded end time.
        /// </summary>
        public async Task<Models.StatiSessioneLive> LoadEventLiveSessionStatesAsync(string httpUri, string token, Guid manifestazioneId, int garaId, string sessioneId, bool fromSyncMethod = false)
        {
            try
            {
                string message = "";

                if (!_utilityClass.IsUriValid(httpUri))
                {
                    message = "HttpClient Uri not valid or not allowed to share data";

                    throw new Exception("*** Unable to locate the current Uri " + httpUri + " (LoadEventLiveSessionStatesAsync) | " + message);
                }

                using (HttpClient client = new HttpClient() { BaseAddress = new Uri(httpUri) })
                {
                    SetTokenExternalClientRequestAsync(client, token, "LoadEventLiveSessionStatesAsync");

                    // The notes endpoint also returns the event, race and session objects. The
                    // code below relies on those, especially the session state and times and the
                    // event's time-zone id.
                    Models.ApiRequests.ApiResponse<Models.NoteSessione> apiSessionNotesResponse = await client.GetFromJsonAsync<Models.ApiRequests.ApiResponse<Models.NoteSessione>>(new Uri(string.Format("{0}{1}/{2}/{3}/{4}", httpUri, "/api/nota", manifestazioneId, garaId, sessioneId)));

                    if (apiSessionNotesResponse == null || (apiSessionNotesResponse != null && !apiSessionNotesResponse.IsSuccessStatusCode))
                    {
                        message = apiSessionNotesResponse != null ? apiSessionNotesResponse.Message : "Request result is null";

                        throw new Exception("*** Unable to load the data (LoadEventLiveSessionStatesAsync) | " + message);
                    }

                    // Only sessions in progress or finished are accepted. Any other state fails
                    // with a generic message.
                    if (apiSessionNotesResponse.Result.Sessione.Stato != Models.Enumerations.TipoStatoSessioneEnum.InCorso &&
                        apiSessionNotesResponse.Result.Sessione.Stato != Models.Enumerations.TipoStatoSessioneEnum.Terminata)
                    {
                        message = "Wrong session request";

                        throw new Exception("*** Unable to load the data (LoadEventLiveSessionStatesAsync) | " + message);
                    }

                    Models.StatiSessioneLive statiSessione = new Models.StatiSessioneLive()
                    {
                        Manifestazione = apiSessionNotesResponse.Result.Manifestazione,
                        Gara = apiSessionNotesResponse.Result.Gara,
                        Sessione = apiSessionNotesResponse.Result.Sessione
                    };

                    // Records whether a synthetic start state was added, so the loop can drop a
                    // leading green-flag note that would repeat it.
                    bool orarioStart = false;
                    // Notes without a state value are discarded before any ordering logic. States
                    // are later appended in the list order of the server's reply; nothing here
                    // sorts them.
                    List<Models.NotaIscritto> notes = apiSessionNotesResponse.Result.Note?.Where(n => n.Nota.Stato.HasValue)?.ToList();
                    List<Models.StatoSessioneLive> statesTemp = new List<Models.StatoSessioneLive>();

                    // The start is synthesized when no note exists at or before OrarioStart. If
                    // OrarioStart is null, the lifted comparison is false for every note, so this
                    // branch is entered, but the inner check then adds nothing.
                    if (notes == null || notes?.Count == 0 || !notes.Where(n => n.Nota.Orario <= statiSessione.Sessione.OrarioStart).Any())
                    {
                        if (statiSessione.Sessione.OrarioStart != null)
                        {
                            // The first timeline entry is a green flag at the session start. Its
                            // UTC time is converted through the event's time-zone id.
                            Models.StatoSessioneLive stato = new Models.StatoSessioneLive()
                            {
                                Orario = statiSessione.Sessione.OrarioStart.Value,
                                OrarioUTC = _utilityClass.CustomToUniversalTime(statiSessione.Sessione.OrarioStart.Value, statiSessione.Manifestazione.FusoOrario),
                                Stato = Models.Enumerations.TipoStatoSessioneLiveEnum.BandieraVerde
                            };

                            statesTemp.Add(stato);

                            orarioStart = true;
                        }
                    }

                    if (notes != null && notes?.Count > 0)
                    {
                        for (int i = 0; i < notes?.Count; i++)
                        {
                            Models.NotaIscritto nota = notes[i];

                            // Example with start 10:00 and notes [green 10:05, green 10:10, B
                            // 10:20, B 10:22, green 10:30]. No note is at or before 10:00, so
                            // green at 10:00 was added, and note 0 is skipped here.
                            if (orarioStart && i == 0 && nota.Nota.Stato == Model.Enumerations.TipoStatoNotaEnum.BandieraVerde) { continue; }

                            // Each note is compared with the previous note in the list, even if
                            // that one was skipped. In the example, green 10:10 and B 10:22 are
                            // dropped, leaving B 10:20 and green 10:30.
                            if (i > 0 && nota.Nota.Stato == notes[i - 1].Nota.Stato) { continue; }

                            // The note state is mapped to a live session state by the utility
                            // object, and .Value assumes that mapping produces a value.
                            Models.StatoSessioneLive stato = new Models.StatoSessioneLive()
                            {
                                Orario = nota.Nota.Orario,
                                OrarioUTC = _utilityClass.CustomToUniversalTime(nota.Nota.Orario, statiSessione.Manifestazione.FusoOrario),
                                Stato = _utilityClass.TipoStatoSessioneLiveDaNote(nota.Nota.Stato.Value).Value
                            };

                            statesTemp.Add(stato);
                        }
                    }

                    // The checkered flag is always appended last when its time is set, after all
                    // note-derived states, whatever their times.
                    if (statiSessione.Sessione.OrarioBandieraScacchi != null)
                    {
                        Models.StatoSessioneLive stato = new Models.StatoSessioneLive()
                        {
                            Orario = statiSessione.Sessione.OrarioBandieraScacchi.Value,
                            OrarioUTC = _utilityClass.CustomToUniversalTime(statiSessione.Sessione.OrarioBandieraScacchi.Value, statiSessione.Manifestazione.FusoOrario),
                            Stato = Models.Enumerations.TipoStatoSessioneLiveEnum.BandieraScacchi
                        };

                        statesTemp.Add(stato);
                    }

                    // In the example, with a checkered time of 11:00, the result holds four
                    // states: green 10:00, mapped B 10:20, mapped green 10:30 and checkered 11:00.
                    statiSessione.Stati = statesTemp.ToArray();

                    return statiSessione;
                }
            }
            catch (Exception e)
            {
                // Rethrow on the sync path; otherwise notify and return null below.
                if (fromSyncMethod) { throw e; }

                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));

                return null;
            }
        }

        /// <summary>
        /// Fetches the weather record of one session in a single request.
        /// </summary>
        public async Task<Models.MeteoSessione> LoadEventSessionWeatherAsync(string httpUri, string token, Guid manifestazioneId, int garaId, string sessioneId, bool fromSyncMethod = false)
        {
            try
            {
                string message = "";

                if (!_utilityClass.IsUriValid(httpUri))
                {
                    message = "HttpClient Uri not valid or not allowed to share data";

                    throw new Exception("*** Unable to locate the current Uri " + httpUri + " (LoadEventSessionWeatherAsync) | " + message);
                }

                using (HttpClient client = new HttpClient() { BaseAddress = new Uri(httpUri) })
                {
                    SetTokenExternalClientRequestAsync(client, token, "LoadEventSessionWeatherAsync");

                    // URL pattern {base}/api/meteo/{manifestazioneId}/{garaId}/{sessioneId}.
                    Models.ApiRequests.ApiResponse<Models.MeteoSessione> apiSessionWeatherResponse = await client.GetFromJsonAsync<Models.ApiRequests.ApiResponse<Models.MeteoSessione>>(new Uri(string.Format("{0}{1}/{2}/{3}/{4}", httpUri, "/api/meteo", manifestazioneId, garaId, sessioneId)));

                    // Fails on a null envelope or an unsuccessful status, passing on the server
                    // message when there is one.
                    if (apiSessionWeatherResponse == null || (apiSessionWeatherResponse != null && !apiSessionWeatherResponse.IsSuccessStatusCode))
                    {
                        message = apiSessionWeatherResponse != null ? apiSessionWeatherResponse.Message : "Request result is null";

                        throw new Exception("*** Unable to load the data (LoadEventSessionWeatherAsync) | " + message);
                    }

                    // Returns the weather payload. It may be null even on success.
                    return apiSessionWeatherResponse?.Result;
                }
            }
            catch (Exception e)
            {
                // Rethrow on the sync path; otherwise notify and return null below.
                if (fromSyncMethod) { throw e; }

                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));

                return null;
            }
        }


        /// <summary>
        /// Repeats the container and event lookup of LoadEventAsync, then turns the event's stored
        /// zone id into offset details using the local system's time-zone database.
        /// </summary>
        public async Task<Models.FusoOrario> LoadEventTimeZoneInfoAsync(string httpUri, string token, Guid manifestazioneId, bool fromSyncMethod = false)
        {
            try
            {
                string message = "";

                if (!_utilityClass.IsUriValid(httpUri))
                {
                    message = "HttpClient Uri not valid or not allowed to share data";

                    throw new Exception("*** Unable to locate the current Uri " + httpUri + " (LoadEventTimeZoneInfoAsync) | " + message);
                }

                using (HttpClient client = new HttpClient() { BaseAddress = new Uri(httpUri) })
                {
                    SetTokenExternalClientRequestAsync(client, token, "LoadEventTimeZoneInfoAsync");

                    // Resolves the container from the base URI, as in LoadEventAsync.
                    Models.ApiRequests.ApiResponse<Models.Contenitore> apiContainerResponse = await client.GetFromJsonAsync<Models.ApiRequests.ApiResponse<Models.Contenitore>>(new Uri(httpUri + "/api/contenitore?uri=" + httpUri));

                    if (apiContainerResponse == null || (apiContainerResponse != null && (!apiContainerResponse.IsSuccessStatusCode || apiContainerResponse.Result == null)))
                    {
                        message = apiContainerResponse != null ? apiContainerResponse.Message : "Request result is null";

                        throw new Exception("*** Unable to locate the current Uri " + httpUri + " (LoadEventTimeZoneInfoAsync) | " + message);
                    }

                    // Lists the container's events so the requested one can be found by id.
                    Models.ApiRequests.ApiResponse<IEnumerable<Models.Manifestazione>> apiEventResponse = await client.GetFromJsonAsync<Models.ApiRequests.ApiResponse<IEnumerable<Models.Manifestazione>>>(new Uri(httpUri + "/api/manifestazione" + "/" + apiContainerResponse?.Result.ContenitoreId));

                    if (apiEventResponse == null || (apiEventResponse != null && !apiEventResponse.IsSuccessStatusCode))
                    {
                        message = apiEventResponse != null ? apiEventResponse.Message : "Request result is null";

                        throw new Exception("*** Unable to load the data (LoadEventTimeZoneInfoAsync) | " + message);
                    }

                    // An unknown event id leaves this null, and the method returns null without
                    // notifying.
                    Models.Manifestazione manifestazione = apiEventResponse?.Result?.FirstOrDefault(m => m.ManifestazioneId == manifestazioneId);

                    Models.FusoOrario result = null;

                    if (manifestazione != null && manifestazione.FusoOrario != null)
                    {
                        // FindSystemTimeZoneById throws TimeZoneNotFoundException when this
                        // machine does not know the stored id. The catch below turns that into a
                        // notification or a rethrow.
                        TimeZoneInfo timeZoneInfoNetCore = TimeZoneInfo.FindSystemTimeZoneById(manifestazione.FusoOrario);

                        if (timeZoneInfoNetCore != null)
                        {
                            // BaseUtcOffset is the standard offset. GetUtcOffset on the event date
                            // includes any daylight saving shift in force on that date, so the two
                            // offsets can differ by an hour.
                            result = new Models.FusoOrario()
                            {
                                Descrizione = timeZoneInfoNetCore.DisplayName,
                                UtcOffsetBase = timeZoneInfoNetCore.BaseUtcOffset,
                                UtcOffsetReale = timeZoneInfoNetCore.GetUtcOffset(manifestazione.Data),
                                SalvataggioConOraLegaleSupportato = timeZoneInfoNetCore.SupportsDaylightSavingTime
                            };
                        }
                    }

                    return result;
                };
            }
            catch (Exception e)
            {
                // Rethrow on the sync path; otherwise notify and return null below.
                if (fromSyncMethod) { throw e; }

                NotifyMessage.Invoke(this, new Events.MessageEventArgs(e.Message, true));

                return null;
            }
        }

        /// <summary>
        /// Attaches the token as a bearer Authorization header on this client only. It throws, with
        /// the caller's method name in the message, when the token is empty, whitespace or rejected
        /// by IsTokenValid. The exception reaches the caller's catch before any request is sent.
        /// </summary>
        private void SetTokenExternalClientRequestAsync(HttpClient client, string token, string method)
        {
            try
            {
                if (!string.IsNullOrEmpty(token) &&
                    !string.IsNullOrWhiteSpace(token) &&
                    _utilityClass.IsTokenValid(token))
                {
                    client.DefaultRequestHeaders.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("bearer", token);
                }
                else
                {
                    throw new Exception("*** Unable to load the data (" + method + ") | Token is not valid");
                }
            }
            catch (Exception)
            {
                // The exception is rethrown unchanged, so the calling load method's catch sees it
                // as-is.
                throw;
            }
        }

        /// <summary>
        /// Asks a public IP echo service for this machine's public address and returns it only if
        /// the trimmed text parses as an IP address. It returns null on a parse failure or any
        /// exception, so login can go ahead without it.
        /// </summary>
        private async Task<string> GetExternalIpAdress()
        {
            try
            {
                // This client is separate from the API client and carries no token or base
                // address.
                HttpClient httpClient = new HttpClient();

                string address = await httpClient.GetStringAsync("https://ipinfo.io/ip");

                // The reply is trimmed before parsing, so a trailing line break does not make
                // TryParse fail.
                if (System.Net.IPAddress.TryParse(address.Replace(@"\r\n", "").Replace(@"\n", "").Trim(), out System.Net.IPAddress ipAdress))
                {
                    return ipAdress.ToString().Trim();
                }
                else
                {
                    return null;
                }
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Resolves this machine's own host name and returns the first IPv4 address in the order
        /// DNS lists them. It returns null when there is none or the lookup throws.
        /// </summary>
        private string GetLocalIpAdress()
        {
            try
            {
                var host = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName());

                foreach (var ip in host.AddressList)
                {
                    // IPv6 entries are passed over, so only an InterNetwork address can be
                    // returned.
                    if (ip.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)
                    {
                        return ip.ToString().Trim();
                    }
                }

                return null;
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
