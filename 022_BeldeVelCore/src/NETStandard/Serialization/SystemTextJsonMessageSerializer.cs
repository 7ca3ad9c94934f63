using System.Text.Json;

namespace BeldeVel.Core.NETStandard.Serialization;

/// <summary>
/// Serializes messages as <typeparamref name="T"/> with System.Text.Json, so the discriminator of
/// the registered derived type is written and read. The compressed form is the JSON gzipped and
/// Base64 encoded.
/// </summary>
public class SystemTextJsonMessageSerializer<T> : IMessageSerializer<T>
{
    private readonly MessageSerializerOptions<T> _options;

    public SystemTextJsonMessageSerializer(MessageSerializerOptions<T> options)
    {
        _options = options;
    }

    public string SerializeMessage(T message)
    {
        return JsonSerializer.Serialize<T>(message, _options.JsonSerializerOptions);
    }

    public T DeserializeMessage(string serializedMessage)
    {
        return JsonSerializer.Deserialize<T>(serializedMessage, _options.JsonSerializerOptions);
    }

    public string SerializeAndCompressMessage(T message)
    {
        return SerializationHelpers.GzipToBase64(SerializeMessage(message));
    }

    public T DeserializeCompressedMessage(string compressedMessage)
    {
        return DeserializeMessage(SerializationHelpers.GunzipFromBase64(compressedMessage));
    }
}
