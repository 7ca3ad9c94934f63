/*
 * A Pilota identified by ManifestazioneId, GaraId, IscrittoId and PilotaId, with optional Nome,
 * Cognome, Sigla and Nazionalità, a non-nullable Nominativo and an optional NominativoBreve.
 */
using System;

namespace LiveDataConnection.Models
{
    public class Pilota
    {
        public Guid ManifestazioneId { get; set; }
        public int GaraId { get; set; }
        public int IscrittoId { get; set; }
        public int PilotaId { get; set; }
        public string? Nome { get; set; }
        public string? Cognome { get; set; }
        public string? Sigla { get; set; }
        public string? Nazionalità { get; set; }
        public string Nominativo { get; set; }
        public string? NominativoBreve { get; set; }
    }
}
