namespace BeldeVel.Core.NETStandard.Communication;

/// <summary>A ServerSocket accepted a client; ClientId names it in later events and sends.</summary>
public class ClientConnectedEventArgs : EventArgs
{
    public ClientConnectedEventArgs(Guid aClientId)
    {
        ClientId = aClientId;
    }

    public Guid ClientId { get; }
}
