using System.Text.Json;

namespace BrivoVik.WinFormsControls.Export.Helpers;

/// <summary>
/// The writing half: null, and a value that is no real time (NaN, infinite, double.MaxValue),
/// are written as JSON null.
/// </summary>
public partial class InvalidNullableDoubleToNullConverter
{
    public override void Write(Utf8JsonWriter writer, double? value, JsonSerializerOptions options)
    {
        if (value == null || double.IsNaN(value.Value) || double.IsInfinity(value.Value) || value.Value == double.MaxValue)
        {
            writer.WriteNullValue();
            return;
        }

        writer.WriteNumberValue(value.Value);
    }
}
