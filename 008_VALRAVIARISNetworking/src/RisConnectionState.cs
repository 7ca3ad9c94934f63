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
        Disconnected,
        DisconnectedEndPoint,
        ConnectionFailed,
        AuthenticationFailed,
        ConnectionLost,
        // The RIS SDK's names that BaseRisSdkWrapper reads, each joined to the state it stands for;
        // the connection never waits for a server configuration nor synchronizes (it streams
        // straight after the login), so those two stand alone.
        WaitingForServerConfiguration,
        Synchronizing,
        Uninitialized = Idle,
        Configuring = Authenticating,
        Connected = Streaming,
        Paused = StoppedStreaming,
        Retrying = Reconnecting,
        ServerStopping = DisconnectedEndPoint,
        Faulted = ConnectionFailed
    }
}
