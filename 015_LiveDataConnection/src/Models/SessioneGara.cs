/*
 * Pairs a Gara with a Sessione; SessioniManifestazione holds an array of these.
 */
namespace LiveDataConnection.Models
{
    public class SessioneGara
    {
        public Gara Gara { get; set; }
        public Sessione Sessione { get; set; }
    }
}
