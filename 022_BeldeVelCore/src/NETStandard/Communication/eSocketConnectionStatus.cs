namespace BeldeVel.Core.NETStandard.Communication;

/// <summary>
/// State of one socket connection (client sockets) or of a connection-like feed interface.
/// </summary>
public enum eSocketConnectionStatus
{
    NotConnected,
    Connecting,
    Connected,
    Closed,
    AwaitingConnection,
    TimedOut,
    ConnectionFailed,
    ConnectionError,
    WaitingForErrorRecovery,
    ReconnectionAttemptsExhausted,
    Authenticating,
    AuthenticationFailed
}
