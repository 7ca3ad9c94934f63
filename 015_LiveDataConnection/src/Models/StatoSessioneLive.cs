/*
 * A TipoStatoSessioneLiveEnum state with its local and UTC times; the IUtilityClass mapping
 * methods return this enum.
 */
using System;
using LiveDataConnection.Models.Enumerations;

namespace LiveDataConnection.Models
{
    public class StatoSessioneLive
    {
        public DateTime Orario { get; set; }
        public DateTime OrarioUTC { get; set; }
        public TipoStatoSessioneLiveEnum Stato { get; set; }
    }
}
