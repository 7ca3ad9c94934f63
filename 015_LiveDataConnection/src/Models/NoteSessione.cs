/*
 * Groups a Manifestazione, Gara and Sessione with a NotaIscritto array in one payload.
 */
namespace LiveDataConnection.Models
{
    public class NoteSessione
    {
        public Manifestazione Manifestazione { get; set; }
        public Gara Gara { get; set; }
        public Sessione Sessione { get; set; }
        public NotaIscritto[] Note { get; set; }
    }
}
