/*
 * A TipoStatoSessioneEnum state tagged with the GaraId and SessioneId it applies to.
 */
using LiveDataConnection.Models.Enumerations;

namespace LiveDataConnection.Models
{
    public class StatoSessione
    {
        public int GaraId { get; set; }
        public string SessioneId { get; set; }
        public TipoStatoSessioneEnum Stato { get; set; }
    }
}
