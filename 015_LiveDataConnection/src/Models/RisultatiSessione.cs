/*
 * Groups a Manifestazione, Gara and Sessione with a Risultato array in one payload.
 */
namespace LiveDataConnection.Models
{
    public class RisultatiSessione
    {
        public Manifestazione Manifestazione { get; set; }
        public Gara Gara { get; set; }
        public Sessione Sessione { get; set; }
        public Risultato[] Risultati { get; set; }
    }
}
