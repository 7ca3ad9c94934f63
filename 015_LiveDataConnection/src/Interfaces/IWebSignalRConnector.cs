/*
 * Declares the SignalR hub connector of the live data connection. It starts and stops a hub
 * connection from a URI and token, joins or leaves a hub group keyed by event id, optional race id
 * and session id, and reports whether it is connected. Every method has a Task-returning twin, and
 * its events carry hub connection states and session data to listeners.
 */
using System;
using System.Threading.Tasks;
using LiveDataConnection.Events;
using LiveDataConnection.Models;
using LiveDataConnection.Models.Enumerations;
using Microsoft.AspNetCore.SignalR.Client;

namespace LiveDataConnection.Interfaces
{
    public interface IWebSignalRConnector
    {
        event EventHandler<MessageEventArgs> NotifyMessage;
        /// <summary>
        /// Carries TipoHubConnectionState values.
        /// </summary>
        event EventHandler<TipoHubConnectionState> NotifyHubConnection;
        event EventHandler<StatoSessione> NotifySessionState;
        event EventHandler<StatoSessioneLive> NotifyLiveSessionState;
        event EventHandler<OrarioStart> NotifySessionStartTime;
        event EventHandler<RigaClassifica[]> NotifySessionStandings;
        event EventHandler<Transito> NotifySessionPassings;
        event EventHandler<int> NotifySessionPassingsChange;
        /// <summary>
        /// Carries no data, unlike NotifyLiveSessionState.
        /// </summary>
        event EventHandler NotifyLiveSessionStateChange;
        void StartHubConnection(string httpUri, string token);
        void StopHubConnection();
        void SubscribeToHubGroup(Guid eventId, int? raceId, string sessionId);
        void UnsubscribeFromHubGroup(Guid eventId, int? raceId, string sessionId);
        HubConnection? GetHubConnection();
        bool GetIsHubConnected();
        void InitializeSessionStandings();
        Task StartHubConnectionAsync(string httpUri, string token);
        Task StopHubConnectionAsync();
        Task SubscribeToHubGroupAsync(Guid eventId, int? raceId, string sessionId);
        Task UnsubscribeFromHubGroupAsync(Guid eventId, int? raceId, string sessionId);
        Task<HubConnection?> GetHubConnectionAsync();
        Task<bool> GetIsHubConnectedAsync();
        Task InitializeSessionStandingsAsync();
    }
}
