/*
 * A Gara identified by ManifestazioneId and GaraId, with a full and an optional short description,
 * a TipoMezzoEnum, grid layout settings, an optional MassimoNumeroGuide and boolean switches such
 * as ConGuide, OmettiAnalisiTempi and ConSosteBox.
 */
using System;
using LiveDataConnection.Models.Enumerations;

namespace LiveDataConnection.Models
{
    public class Gara
    {
        public Guid ManifestazioneId { get; set; }
        public int GaraId { get; set; }
        public string Descrizione { get; set; }
        public string? DescrizioneBreve { get; set; }
        public bool ConGuide { get; set; }
        public TipoMezzoEnum TipoMezzo { get; set; }
        public bool GrigliaPoleDestra { get; set; }
        public int GrigliaPosizioniPerFila { get; set; }
        public int? MassimoNumeroGuide { get; set; }
        public bool LibereConDettaglioGuide { get; set; }
        public bool OmettiAnalisiTempi { get; set; }
        public bool ConSosteBox { get; set; }
    }
}
