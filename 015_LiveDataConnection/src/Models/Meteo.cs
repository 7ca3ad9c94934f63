/*
 * One weather reading for a ManifestazioneId, GaraId and optional SessioneId, with decimal
 * measurements, wind speed and direction in raw, rounded and cardinal forms, and a local Orario.
 */
using System;

namespace LiveDataConnection.Models
{
    public class Meteo
    {
        public Guid ManifestazioneId { get; set; }
        public int GaraId { get; set; }
        public string? SessioneId { get; set; }
        public DateTime Orario { get; set; }
        public decimal TemperaturaAria { get; set; }
        public decimal TemperaturaPista { get; set; }
        public int Umidità { get; set; }
        public decimal PressioneAtmosferica { get; set; }
        public decimal VelocitàVento { get; set; }
        public int DirezioneVentoGradi { get; set; }
        public string Ora { get; set; }
        public int VelocitàVentoArrotondata { get; set; }
        public string PuntoCardinale { get; set; }
        public string PuntoCardinaleDettagliato { get; set; }
        /// <summary>
        /// MeteoSessione overwrites this from Orario and Manifestazione.FusoOrario through
        /// CustomToUniversalTime.
        /// </summary>
        public DateTime OrarioUTC { get; set; }
    }
}
