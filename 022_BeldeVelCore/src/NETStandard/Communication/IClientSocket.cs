namespace BeldeVel.Core.NETStandard.Communication;

/// <summary>
/// A client connection to a timing server that connects, reconnects and hands on what it receives.
/// </summary>
public interface IClientSocket
{
    /// <summary>The connection's ID, "host:port".</summary>
    string ID { get; }

    eSocketConnectionStatus ConnectionStatus { get; }

    /// <summary>Data received, in the order it arrived; the sender is the socket.</summary>
    event EventHandler<ReadOnlyMemory<byte>> HandleDataReceived;

    event EventHandler<ConnectionStatusChangedEventArgs> ConnectionStatusChanged;

    /// <summary>Raised each time a connection has been made (also after a reconnect).</summary>
    event EventHandler SocketConnectionCompleted;

    /// <summary>Starts connecting; returns at once, the connection is made in the background.</summary>
    void ConnectToSocket();

    /// <summary>Closes the connection for good: no reconnect follows.</summary>
    void EndConnection();

    /// <summary>The server reported an error: the connection is dropped and made again, as often as the error retry attempts allow.</summary>
    void HandleErrorFromServer(string aMessage);

    /// <summary>Writes the bytes to the server and returns how many were sent.</summary>
    int SendData(byte[] aData);
}
