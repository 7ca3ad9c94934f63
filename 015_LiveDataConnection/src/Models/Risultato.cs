/*
 * One Risultato row for a ManifestazioneId, GaraId and SessioneId, with position, PilotaId, the
 * full Iscritto, state, laps, optional PuntoUltimoPassaggio, two optional times and an optional
 * SosteBox count.
 */
using System;
using LiveDataConnection.Models.Enumerations;
using System.Text.Json.Serialization;

namespace LiveDataConnection.Models
{
    public class Risultato
    {
        public Guid ManifestazioneId { get; set; }
        public int GaraId { get; set; }
        public string SessioneId { get; set; }
        public bool Riepilogativa { get; set; }
        public int Posizione { get; set; }
        public int PilotaId { get; set; }
        public Iscritto Iscritto { get; set; }
        public TipoStatoRisultatoEnum Stato { get; set; }
        public int Giri { get; set; }
        public int? PuntoUltimoPassaggio { get; set; }
        /// <summary>
        /// Both nullable TimeSpan fields are read and written through JsonTimeSpanConverter instead
        /// of the default System.Text.Json handling.
        /// </summary>
        [JsonConverter(typeof(JsonTimeSpanConverter))]
        public TimeSpan? Tempo { get; set; }
        [JsonConverter(typeof(JsonTimeSpanConverter))]
        public TimeSpan? TempoGara { get; set; }
        public int? SosteBox { get; set; }
    }
}
