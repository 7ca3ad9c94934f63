using System.Linq;
using System.Reflection;
using System.Text.Json.Serialization;
using System.Text.Json.Serialization.Metadata;
using BeldeVel.Core.NETStandard.Serialization;
using GalveZa.Core.Definitions.Communication.Messages;

namespace BrivoVik.Core.Definitions.Communication.Serialization
{
    /// <summary>
    /// Lets a message serializer read messages written before the short JSON names: for every
    /// registered message type, each property that carries a JsonPropertyName is also accepted
    /// under its CLR name (e.g. "CarID" beside "cid"). Writing is unchanged; the extra names are
    /// read-only. A name the contract already uses is left alone.
    /// </summary>
    public static class LegacyPropertyNameCustomSerializer
    {
        public static void RegisterForAll(MessageSerializerOptions<BaseTimingMessage> messageSerializerOptions)
        {
            if (!(messageSerializerOptions.JsonSerializerOptions.TypeInfoResolver is DefaultJsonTypeInfoResolver resolver))
                return;

            var messageTypes = new HashSet<Type>(messageSerializerOptions.RegisteredTypes.Values);
            resolver.Modifiers.Add(typeInfo =>
            {
                if (typeInfo.Kind == JsonTypeInfoKind.Object && messageTypes.Contains(typeInfo.Type))
                    AddLegacyNames(typeInfo);
            });
        }

        private static void AddLegacyNames(JsonTypeInfo typeInfo)
        {
            var usedNames = new HashSet<string>(typeInfo.Properties.Select(p => p.Name));

            foreach (JsonPropertyInfo property in typeInfo.Properties.ToList())
            {
                if (!(property.AttributeProvider is MemberInfo member) || member.GetCustomAttribute<JsonPropertyNameAttribute>() == null)
                    continue;
                if (property.Set == null || usedNames.Contains(member.Name))
                    continue;

                JsonPropertyInfo legacy = typeInfo.CreateJsonPropertyInfo(property.PropertyType, member.Name);
                legacy.Set = property.Set;
                legacy.CustomConverter = property.CustomConverter;
                typeInfo.Properties.Add(legacy);
                usedNames.Add(member.Name);
            }
        }
    }
}
