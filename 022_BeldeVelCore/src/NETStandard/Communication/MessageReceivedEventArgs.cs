namespace BeldeVel.Core.NETStandard.Communication;

/// <summary>Bytes a ServerSocket received from one client, as they arrived (not split into messages).</summary>
public class MessageReceivedEventArgs : EventArgs
{
    public MessageReceivedEventArgs(Guid aClientId, ReadOnlyMemory<byte> aMessage)
    {
        ClientId = aClientId;
        Message = aMessage;
    }

    public Guid ClientId { get; }

    public ReadOnlyMemory<byte> Message { get; }
}
