/*
 * Declares the web API calls of the live data connection. A token is obtained from a user name and
 * password, and events, entrants, sessions, results, passings, live session states, weather and
 * time zone data are loaded with it. Each load takes the base URI and the token that the GetToken
 * methods return. Every call exists as a synchronous method and as a Task-returning twin, and
 * NotifyMessage raises MessageEventArgs to listeners.
 */
using System;
using System.Threading.Tasks;
using LiveDataConnection.Events;
using LiveDataConnection.Models;
using LiveDataConnection.Models.Enumerations;

namespace LiveDataConnection.Interfaces
{
    public interface IWebApiRequests
    {
        event EventHandler<MessageEventArgs> NotifyMessage;
        string GetToken(string httpUri, string userName, string password);
        /// <summary>
        /// Loads one event by its Guid, while LoadEvents takes no id and returns an array of
        /// events.
        /// </summary>
        Models.Manifestazione LoadEvent(string httpUri, string token, Guid manifestazioneId);
        Models.Manifestazione[] LoadEvents(string httpUri, string token);
        Models.IscrittiGara LoadEventRaceEntrants(string httpUri, string token, Guid manifestazioneId, int garaId);
        /// <summary>
        /// Here garaId is optional, unlike the result, passing, live state and weather loads, which
        /// require both garaId and a string sessioneId.
        /// </summary>
        Models.SessioniManifestazione LoadEventSessions(string httpUri, string token, Guid manifestazioneId, int? garaId = null);
        Models.RisultatiSessione LoadEventSessionResults(string httpUri, string token, Guid manifestazioneId, int garaId, string sessioneId);
        Models.TransitiSessione LoadEventSessionPassings(string httpUri, string token, Guid manifestazioneId, int garaId, string sessioneId, int? iscrittoId = null);
        Models.StatiSessioneLive LoadEventLiveSessionStates(string httpUri, string token, Guid manifestazioneId, int garaId, string sessioneId);
        Models.MeteoSessione LoadEventSessionWeather(string httpUri, string token, Guid manifestazioneId, int garaId, string sessioneId);
        Models.FusoOrario LoadEventTimeZoneInfo(string httpUri, string token, Guid manifestazioneId);
        /// <summary>
        /// The Task versions repeat the synchronous signatures and add a trailing fromSyncMethod
        /// flag that defaults to false.
        /// </summary>
        Task<string> GetTokenAsync(string httpUri, string userName, string password, bool fromSyncMethod = false);
        Task<Models.Manifestazione> LoadEventAsync(string httpUri, string token, Guid manifestazioneId, bool fromSyncMethod = false);
        Task<Models.Manifestazione[]> LoadEventsAsync(string httpUri, string token, bool fromSyncMethod = false);
        Task<Models.IscrittiGara> LoadEventRaceEntrantsAsync(string httpUri, string token, Guid manifestazioneId, int garaId, bool fromSyncMethod = false);
        Task<Models.SessioniManifestazione> LoadEventSessionsAsync(string httpUri, string token, Guid manifestazioneId, int? garaId = null, bool fromSyncMethod = false);
        Task<Models.RisultatiSessione> LoadEventSessionResultsAsync(string httpUri, string token, Guid manifestazioneId, int garaId, string sessioneId, bool fromSyncMethod = false);
        Task<Models.TransitiSessione> LoadEventSessionPassingsAsync(string httpUri, string token, Guid manifestazioneId, int garaId, string sessioneId, int? iscrittoId = null, bool fromSyncMethod = false);
        Task<Models.StatiSessioneLive> LoadEventLiveSessionStatesAsync(string httpUri, string token, Guid manifestazioneId, int garaId, string sessioneId, bool fromSyncMethod = false);
        Task<Models.MeteoSessione> LoadEventSessionWeatherAsync(string httpUri, string token, Guid manifestazioneId, int garaId, string sessioneId, bool fromSyncMethod = false);
        Task<Models.FusoOrario> LoadEventTimeZoneInfoAsync(string httpUri, string token, Guid manifestazioneId, bool fromSyncMethod = false);
    }
}
