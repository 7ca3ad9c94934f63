/*
 * One Transito: ids for the session, Iscritto, Pilota and PuntoId, a local Orario, a float
 * Velocità, NonValido and Box flags and an optional PosizioneTraguardo.
 */
using System;

namespace LiveDataConnection.Models
{
    public class Transito
    {
        public Guid ManifestazioneId { get; set; }
        public int GaraId { get; set; }
        public string SessioneId { get; set; }
        public DateTime Orario { get; set; }
        public int Discriminante { get; set; }
        public int IscrittoId { get; set; }
        public int PilotaId { get; set; }
        public int PuntoId { get; set; }
        public float Velocità { get; set; }
        public bool NonValido { get; set; }
        public bool Box { get; set; }
        public int? PosizioneTraguardo { get; set; }
        /// <summary>
        /// TransitiSessione overwrites this from Orario and Manifestazione.FusoOrario.
        /// </summary>
        public DateTime OrarioUTC { get; set; }
    }
}
