namespace VALRAVIA.RIS.Networking
{
    /// <summary>
    /// Idle is the default. The last five states are terminal and allow a new Connect.
    /// </summary>
    public enum RisConnectionState
    {
        Idle,
        Connecting,
        Authenticating,
        Streaming,
        StoppedStreaming,
        Reconnecting,
        Disconnecting,
        Uninitialized,
        Configuring,
        WaitingForServerConfiguration,
        Synchronizing,
        Connected,
        Paused,
        Retrying,
        ServerStopping,
        Faulted,
        Disconnected,
        DisconnectedEndPoint,
        ConnectionFailed,
        AuthenticationFailed,
        ConnectionLost
    }
}
