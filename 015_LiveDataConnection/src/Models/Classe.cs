/*
 * A Classe identified by ManifestazioneId, GaraId and the string ClasseId, plus Descrizione, Sigla
 * and Colore text.
 */
using System;

namespace LiveDataConnection.Models
{
    public class Classe
    {
        public Guid ManifestazioneId { get; set; }
        public int GaraId { get; set; }
        public string ClasseId { get; set; }
        public string Descrizione { get; set; }
        public string Sigla { get; set; }
        public string Colore { get; set; }
    }
}
