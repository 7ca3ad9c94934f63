namespace BeldeVel.Core.NETStandard.Serialization;

/// <summary>
/// Turns messages of one base type into text and back, plainly or compressed for sending.
/// </summary>
public interface IMessageSerializer<T>
{
    string SerializeMessage(T message);

    T DeserializeMessage(string serializedMessage);

    string SerializeAndCompressMessage(T message);

    T DeserializeCompressedMessage(string compressedMessage);
}
