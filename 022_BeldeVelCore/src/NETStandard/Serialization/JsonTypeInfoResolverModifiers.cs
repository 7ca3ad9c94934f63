using System.Collections;
using System.Text.Json.Serialization.Metadata;

namespace BeldeVel.Core.NETStandard.Serialization;

/// <summary>
/// Contract modifiers to add to a resolver's Modifiers list.
/// </summary>
public static class JsonTypeInfoResolverModifiers
{
    /// <summary>
    /// Leaves collection properties that hold no element out of the output (strings are not
    /// collections here). Reading is unchanged: a missing property keeps its default.
    /// </summary>
    public static void IgnoreEmptyCollections(JsonTypeInfo typeInfo)
    {
        if (typeInfo.Kind != JsonTypeInfoKind.Object)
            return;

        foreach (JsonPropertyInfo property in typeInfo.Properties)
        {
            if (property.PropertyType == typeof(string) || !typeof(IEnumerable).IsAssignableFrom(property.PropertyType))
                continue;

            Func<object, object, bool> previous = property.ShouldSerialize;
            property.ShouldSerialize = (owner, value) =>
            {
                if (previous != null && !previous(owner, value))
                    return false;
                if (value is ICollection collection)
                    return collection.Count > 0;
                if (value is IEnumerable enumerable)
                    return enumerable.GetEnumerator().MoveNext();
                return true;
            };
        }
    }
}
