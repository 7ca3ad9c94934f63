/*
 * Weather summary that a Sessione can carry in DatiMeteo; every field is nullable, so any value
 * may be absent.
 */
using LiveDataConnection.Models.Enumerations;

namespace LiveDataConnection.Models
{
    public class DatiMeteo
    {
        public TipoMeteoEnum? Tipo { get; set; }
        public string? Condizioni { get; set; }
        public int? TemperaturaAria { get; set; }
        public int? TemperaturaPista { get; set; }
        public int? Umidità { get; set; }
    }
}
