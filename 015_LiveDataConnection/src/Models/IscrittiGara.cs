/*
 * Bundles a Manifestazione, a Gara and an Iscritto array in one payload.
 */
namespace LiveDataConnection.Models
{
    public class IscrittiGara
    {
        public Manifestazione Manifestazione { get; set; }
        public Gara Gara { get; set; }
        public Iscritto[] Iscritti { get; set; }
    }
}
