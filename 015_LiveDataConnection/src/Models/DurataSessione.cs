/*
 * Progress snapshot for a session: TempoCorrente against TempoTotale, GiroCorrente against
 * GiriTotali, a TipoDurataSessioneEnum, timing and track state enums, and the OrarioAggiornamento
 * time. The two state enums are the pair that IUtilityClass.TipoStatoSessioneLiveDaClassifica
 * takes.
 */
using System;
using LiveDataConnection.Model.Enumerations;
using LiveDataConnection.Models.Enumerations;

namespace LiveDataConnection.Models
{
    public class DurataSessione
    {
        public bool SessioneDiProve { get; set; }
        public TipoDurataSessioneEnum Tipo { get; set; }
        public int TempoCorrente { get; set; }
        public int TempoTotale { get; set; }
        public int GiroCorrente { get; set; }
        public int GiriTotali { get; set; }
        public TipoStatoCronometraggioEnum StatoCronometraggio { get; set; }
        public TipoStatoPistaEnum StatoPista { get; set; }
        public DateTime OrarioAggiornamento { get; set; }
    }
}
