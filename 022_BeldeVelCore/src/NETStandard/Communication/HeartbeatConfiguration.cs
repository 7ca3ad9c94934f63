namespace BeldeVel.Core.NETStandard.Communication;

/// <summary>
/// How a ServerSocket keeps its clients' connections alive: every Interval ms each client gets
/// the bytes that GetHeartbeatMessage returns for its ID (nothing when they are empty).
/// </summary>
public class HeartbeatConfiguration
{
    public HeartbeatConfiguration(int anInterval, Func<Guid, ReadOnlyMemory<byte>> aGetHeartbeatMessage)
    {
        Interval = anInterval;
        GetHeartbeatMessage = aGetHeartbeatMessage;
    }

    public int Interval { get; }

    public Func<Guid, ReadOnlyMemory<byte>> GetHeartbeatMessage { get; }
}
