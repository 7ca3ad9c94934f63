using System;
using System.Globalization;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace LiveDataConnection.Models
{
    /// <summary>
    /// Reads and writes a nullable TimeSpan as its invariant "c" text (e.g. "00:01:23.4560000");
    /// JSON null or an empty string stands for no time.
    /// </summary>
    public class JsonTimeSpanConverter : JsonConverter<TimeSpan?>
    {
        public override TimeSpan? Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            if (reader.TokenType == JsonTokenType.Null)
                return null;
            string? text = reader.GetString();
            if (string.IsNullOrWhiteSpace(text))
                return null;
            return TimeSpan.Parse(text, CultureInfo.InvariantCulture);
        }

        public override void Write(Utf8JsonWriter writer, TimeSpan? value, JsonSerializerOptions options)
        {
            if (value.HasValue)
                writer.WriteStringValue(value.Value.ToString("c", CultureInfo.InvariantCulture));
            else
                writer.WriteNullValue();
        }
    }
}
