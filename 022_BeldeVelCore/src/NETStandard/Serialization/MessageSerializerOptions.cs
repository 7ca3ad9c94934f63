using System.Text.Json;

namespace BeldeVel.Core.NETStandard.Serialization;

/// <summary>
/// The JSON options of a message serializer and the key-to-type table of the messages it knows.
/// Registering a type also lists it as a derived type of <typeparamref name="T"/> in the options'
/// <see cref="HHJsonTypeInfoResolver"/>, with its key as discriminator.
/// </summary>
public class MessageSerializerOptions<T>
{
    private readonly Dictionary<string, Type> _registeredTypes = new Dictionary<string, Type>();

    public MessageSerializerOptions(JsonSerializerOptions jsonSerializerOptions)
    {
        JsonSerializerOptions = jsonSerializerOptions;
    }

    public JsonSerializerOptions JsonSerializerOptions { get; }

    public IReadOnlyDictionary<string, Type> RegisteredTypes => _registeredTypes;

    /// <summary>
    /// Keys must be unique: a second registration under the same key throws.
    /// </summary>
    public void RegisterTypeForAutoSerialization(string key, Type type)
    {
        _registeredTypes.Add(key, type);

        if (JsonSerializerOptions.TypeInfoResolver is HHJsonTypeInfoResolver resolver &&
            resolver.DerivedTypes.TryGetValue(typeof(T), out List<DerivedTypeInfo> derivedTypes))
        {
            derivedTypes.Add(new DerivedTypeInfo(type, key));
        }
    }
}
