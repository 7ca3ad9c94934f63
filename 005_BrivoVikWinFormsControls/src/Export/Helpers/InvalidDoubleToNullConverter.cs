using System.Text.Json;

namespace BrivoVik.WinFormsControls.Export.Helpers;

/// <summary>
/// The writing half: a value that is no real time (NaN, infinite, or double.MaxValue, which the
/// reading half gives back for null) is written as JSON null.
/// </summary>
public partial class InvalidDoubleToNullConverter
{
    public override void Write(Utf8JsonWriter writer, double value, JsonSerializerOptions options)
    {
        if (double.IsNaN(value) || double.IsInfinity(value) || value == double.MaxValue)
        {
            writer.WriteNullValue();
            return;
        }

        writer.WriteNumberValue(value);
    }
}
