namespace BeldeVel.Core.NETStandard.Communication;

/// <summary>
/// Raised by a client socket when its status changes: the host it talks to, the new status and
/// a message (the server's error text, the exception message, or "").
/// </summary>
public class ConnectionStatusChangedEventArgs : EventArgs
{
    public ConnectionStatusChangedEventArgs(string aHostName, eSocketConnectionStatus aConnectionStatus, string aMessage)
    {
        HostName = aHostName;
        ConnectionStatus = aConnectionStatus;
        Message = aMessage;
    }

    public string HostName { get; }

    public eSocketConnectionStatus ConnectionStatus { get; }

    public string Message { get; }
}
