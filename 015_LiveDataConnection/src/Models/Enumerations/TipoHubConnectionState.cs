/*
 * Hub connection states with fixed values; Disconnected, zero, is the default.
 */
namespace LiveDataConnection.Models.Enumerations
{
    public enum TipoHubConnectionState
    {
        Disconnected = 0,
        Connected = 1,
        Connecting = 2,
        Reconnecting = 3,
    }
}
