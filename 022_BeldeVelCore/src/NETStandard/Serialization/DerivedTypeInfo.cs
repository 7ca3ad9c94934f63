namespace BeldeVel.Core.NETStandard.Serialization;

/// <summary>
/// A derived type and the discriminator value that names it in the JSON.
/// </summary>
public class DerivedTypeInfo
{
    public DerivedTypeInfo(Type derivedType, string typeDiscriminator)
    {
        DerivedType = derivedType;
        TypeDiscriminator = typeDiscriminator;
    }

    public Type DerivedType { get; }

    public string TypeDiscriminator { get; }
}
