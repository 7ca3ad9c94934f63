/*
 * Groups a Manifestazione, Gara and Sessione; ClassificaSessioneInCorso carries one as its
 * Sessione.
 */
namespace LiveDataConnection.Models
{
    public class SessioneManifestazione
    {
        public Manifestazione Manifestazione { get; set; }
        public Gara Gara { get; set; }
        public Sessione Sessione { get; set; }
    }
}
