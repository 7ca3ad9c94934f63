/*
 * Groups a Manifestazione, Gara and Sessione with an array of timed StatoSessioneLive entries.
 */
namespace LiveDataConnection.Models
{
    public class StatiSessioneLive
    {
        public Manifestazione Manifestazione { get; set; }
        public Gara Gara { get; set; }
        public Sessione Sessione { get; set; }
        public StatoSessioneLive[] Stati { get; set; }
    }
}
