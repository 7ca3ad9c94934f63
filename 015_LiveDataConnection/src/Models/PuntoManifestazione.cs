/*
 * A point of a Manifestazione identified by PuntoId, with optional Descrizione, a
 * TipoPuntoManifestazioneEnum Tipo, and the PuntoPrincipale and PuntoVelocità flags.
 */
using System;
using LiveDataConnection.Models.Enumerations;

namespace LiveDataConnection.Models
{
    public class PuntoManifestazione
    {
        public Guid ManifestazioneId { get; set; }
        public int PuntoId { get; set; }
        public string? Descrizione { get; set; }
        public TipoPuntoManifestazioneEnum Tipo { get; set; }
        public bool PuntoPrincipale { get; set; }
        public bool PuntoVelocità { get; set; }
    }
}
