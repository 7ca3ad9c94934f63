using System.Text.Json;
using System.Text.Json.Serialization;
using System.Text.Json.Serialization.Metadata;

namespace BeldeVel.Core.NETStandard.Serialization;

/// <summary>
/// Reflection-based contract resolver that makes each base type in the map polymorphic: the
/// derived type is written and read through the discriminator property. The lists are read when a
/// contract is first built, so types must be registered before the options are used.
/// </summary>
public class HHJsonTypeInfoResolver : DefaultJsonTypeInfoResolver
{
    private readonly string _typeDiscriminatorPropertyName;

    public HHJsonTypeInfoResolver(string typeDiscriminatorPropertyName, Dictionary<Type, List<DerivedTypeInfo>> derivedTypes)
    {
        _typeDiscriminatorPropertyName = typeDiscriminatorPropertyName;
        DerivedTypes = derivedTypes;
    }

    public Dictionary<Type, List<DerivedTypeInfo>> DerivedTypes { get; }

    public override JsonTypeInfo GetTypeInfo(Type type, JsonSerializerOptions options)
    {
        JsonTypeInfo typeInfo = base.GetTypeInfo(type, options);

        if (DerivedTypes.TryGetValue(type, out List<DerivedTypeInfo> derivedTypes) && derivedTypes.Count > 0)
        {
            var polymorphismOptions = new JsonPolymorphismOptions
            {
                TypeDiscriminatorPropertyName = _typeDiscriminatorPropertyName,
                UnknownDerivedTypeHandling = JsonUnknownDerivedTypeHandling.FailSerialization,
            };
            foreach (DerivedTypeInfo derivedType in derivedTypes)
            {
                polymorphismOptions.DerivedTypes.Add(new JsonDerivedType(derivedType.DerivedType, derivedType.TypeDiscriminator));
            }
            typeInfo.PolymorphismOptions = polymorphismOptions;
        }

        return typeInfo;
    }
}
