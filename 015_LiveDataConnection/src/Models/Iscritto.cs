/*
 * An Iscritto identified by ManifestazioneId, GaraId and IscrittoId, with text fields, its Classe
 * and a Pilota array.
 */
using System;

namespace LiveDataConnection.Models
{
    public class Iscritto
    {
        public Guid ManifestazioneId { get; set; }
        public int GaraId { get; set; }
        public int IscrittoId { get; set; }
        /// <summary>
        /// Numero is a string, so values keep any leading zeros or letters.
        /// </summary>
        public string Numero { get; set; }
        public string? Concorrente { get; set; }
        public string? Team { get; set; }
        public string? Mezzo { get; set; }
        public string? MezzoCorto { get; set; }
        public Classe Classe { get; set; }
        public Pilota[] Piloti { get; set; }
    }
}
