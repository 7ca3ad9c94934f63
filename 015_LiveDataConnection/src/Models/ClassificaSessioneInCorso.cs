/*
 * Groups a list of RigaClassifica rows with a DurataSessione and a SessioneManifestazione in one
 * payload.
 */
using System.Collections.Generic;

namespace LiveDataConnection.Models
{
    public class ClassificaSessioneInCorso
    {
        public List<RigaClassifica> Classifica { get; set; }
        public DurataSessione DurataSessione { get; set; }
        public SessioneManifestazione Sessione { get; set; }
    }
}
