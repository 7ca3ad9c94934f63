/*
 * A Nota carrying ManifestazioneId, GaraId, SessioneId and Progressivo, with local and UTC times,
 * text, optional IscrittoId and Colore, and an optional state.
 */
using System;
using LiveDataConnection.Model.Enumerations;

namespace LiveDataConnection.Models
{
    public class Nota
    {
        public Guid ManifestazioneId { get; set; }
        public int GaraId { get; set; }
        public string SessioneId { get; set; }
        public int Progressivo { get; set; }
        public DateTime Orario { get; set; }
        public DateTime OrarioUTC { get; set; }
        public string Descrizione { get; set; }
        public int? IscrittoId { get; set; }
        public string? Colore { get; set; }
        /// <summary>
        /// Same enum type that IUtilityClass.TipoStatoSessioneLiveDaNote takes as input.
        /// </summary>
        public TipoStatoNotaEnum? Stato { get; set; }
    }
}
