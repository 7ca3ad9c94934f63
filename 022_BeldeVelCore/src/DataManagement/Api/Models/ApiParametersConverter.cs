using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BeldeVel.DataManagement.Api.Models
{
    /// <summary>
    /// Reads a parameters object: a value that is itself an object is a part (ApiPartModel, e.g.
    /// a championship's "Series" or an item's "Protocol"), anything else its plain value.
    /// </summary>
    public class ApiParametersConverter : JsonConverter<Dictionary<string, object>>
    {
        public override Dictionary<string, object> ReadJson(JsonReader reader, Type objectType, Dictionary<string, object> existingValue, bool hasExistingValue, JsonSerializer serializer)
        {
            var lResult = new Dictionary<string, object>();
            if (reader.TokenType == JsonToken.Null) return lResult;
            foreach (var lProperty in JObject.Load(reader).Properties())
            {
                if (lProperty.Value is JObject lPart)
                    lResult[lProperty.Name] = lPart.ToObject<ApiPartModel>(serializer);
                else if (lProperty.Value is JValue lValue)
                    lResult[lProperty.Name] = lValue.Value;
                else
                    lResult[lProperty.Name] = lProperty.Value;
            }
            return lResult;
        }

        public override void WriteJson(JsonWriter writer, Dictionary<string, object> value, JsonSerializer serializer)
        {
            serializer.Serialize(writer, value == null ? null : new Dictionary<string, object>(value));
        }
    }
}
