/*
 * A Manifestazione with its Gara and PuntoManifestazione arrays, intermediate counts and the
 * FusoOrario id string that the Sessione, Meteo and Transito UTC calculations read.
 */
using System;

namespace LiveDataConnection.Models
{
    public class Manifestazione
    {
        public Guid ManifestazioneId { get; set; }
        public string? Descrizione { get; set; }
        public DateTime Data { get; set; }
        /// <summary>
        /// SpecifyKind only relabels Data as Utc without shifting the clock value, so 10:00
        /// unspecified stays 10:00 Utc.
        /// </summary>
        public DateTime DataUTC => DateTime.SpecifyKind(Data, DateTimeKind.Utc);
        public int NumeroIntermedi { get; set; }
        public int ContenitoreId { get; set; }
        public bool Nascosta { get; set; }
        public string FusoOrario { get; set; }
        public int Progressivo { get; set; }
        public bool SoloPdf { get; set; }
        public bool ContienePdf { get; set; }
        public Gara[] Gare { get; set; }
        public PuntoManifestazione[] PuntiManifestazione { get; set; }
        public int NumeroIntermediPrincipali { get; set; }
    }
}
