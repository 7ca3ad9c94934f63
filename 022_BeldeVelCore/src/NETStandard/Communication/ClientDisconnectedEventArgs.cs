namespace BeldeVel.Core.NETStandard.Communication;

/// <summary>A ServerSocket's client has gone (closed by the client, failed, or too slow to take its data).</summary>
public class ClientDisconnectedEventArgs : EventArgs
{
    public ClientDisconnectedEventArgs(Guid aClientId)
    {
        ClientId = aClientId;
    }

    public Guid ClientId { get; }
}
