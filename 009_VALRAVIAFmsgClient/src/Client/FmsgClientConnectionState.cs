namespace VALRAVIA.Fmsg.Client
{
    /// <summary>
    /// The state of an FmsgClientConnection. Idle (0) is the value before any change.
    /// TryingToListen belongs to the listening side and is never set by the client.
    /// </summary>
    public enum FmsgClientConnectionState
    {
        Idle,
        Connecting,
        Authenticating,
        Connected,
        NotResponding,
        Reconnecting,
        TryingToListen,
        Disconnecting,
        Disconnected,
        DisconnectedByEndPoint,
        Error
    }
}
