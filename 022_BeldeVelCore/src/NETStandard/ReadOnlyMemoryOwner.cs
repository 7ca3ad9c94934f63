namespace BeldeVel.Core.NETStandard;

/// <summary>
/// A block of data handed to a sender that may keep it after the call returns (queued for
/// several receivers, say): the owner holds it until it is disposed.
/// </summary>
public class ReadOnlyMemoryOwner<T> : IDisposable
{
    public ReadOnlyMemoryOwner(T[] aData)
    {
        Memory = aData;
    }

    public ReadOnlyMemory<T> Memory { get; private set; }

    public void Dispose()
    {
        Memory = ReadOnlyMemory<T>.Empty;
    }
}
