/*
 * A Sessione with ids, descriptions, type and state enums, optional DurataTempo or DurataGiri,
 * optional DatiMeteo and flags. Each local time has a UTC twin that MeteoSessione,
 * SessioniManifestazione and TransitiSessione fill using Manifestazione.FusoOrario.
 */
using System;
using LiveDataConnection.Models.Enumerations;

namespace LiveDataConnection.Models
{
    public class Sessione
    {
        public Guid ManifestazioneId { get; set; }
        public int GaraId { get; set; }
        public string SessioneId { get; set; }
        public string Descrizione { get; set; }
        public string? DescrizioneBreve { get; set; }
        public TipoSessioneEnum Tipo { get; set; }
        public TipoStatoSessioneEnum Stato { get; set; }
        public int? DurataTempo { get; set; }
        public int? DurataGiri { get; set; }
        public DatiMeteo? DatiMeteo { get; set; }
        public DateTime Orario { get; set; }
        /// <summary>
        /// These four stay null until set, and the wrappers then leave the matching UTC field null
        /// as well.
        /// </summary>
        public DateTime? OrarioInizio { get; set; }
        public DateTime? OrarioFine { get; set; }
        public DateTime? OrarioStart { get; set; }
        public DateTime? OrarioBandieraScacchi { get; set; }
        public bool NonAggregata { get; set; }
        public bool LiveSingoloTurno { get; set; }
        public bool OmettiTempoGara { get; set; }
        public bool SessioneDiProve { get; set; }
        /// <summary>
        /// Filled by the wrapper constructors from the local fields above; outside them these hold
        /// whatever was deserialised.
        /// </summary>
        public DateTime OrarioUTC { get; set; }
        public DateTime? OrarioInizioUTC { get; set; }
        public DateTime? OrarioFineUTC { get; set; }
        public DateTime? OrarioStartUTC { get; set; }
        public DateTime? OrarioBandieraScacchiUTC { get; set; }
    }
}
