/*
 * Holds a Manifestazione and an array of SessioneGara pairs, and its constructor fills the UTC
 * fields of every contained Sessione. Each conversion passes the local time and the one
 * Manifestazione.FusoOrario to IUtilityClass.CustomToUniversalTime, so all sessions use the same
 * zone, and the Sessione objects are changed in place.
 */
using System;
using LiveDataConnection.Interfaces;

namespace LiveDataConnection.Models
{
    public class SessioniManifestazione
    {
        private readonly IUtilityClass _utilityClass;

        public Manifestazione Manifestazione { get; set; }
        public SessioneGara[] SessioniGara { get; set; }

        public SessioniManifestazione(Manifestazione manifestazione, SessioneGara[] sessioniGara)
        {
            Manifestazione = manifestazione;
            SessioniGara = sessioniGara;

            // Created after the properties are set because CalcolaOrariSessioneUTC, run next,
            // reads SessioniGara and Manifestazione.FusoOrario.
            _utilityClass = new UtilityClass();

            CalcolaOrariSessioneUTC();
        }


        private void CalcolaOrariSessioneUTC()
        {
            // An empty array leaves nothing to convert; each element must carry a Sessione.
            foreach (var sessioneGara in SessioniGara)
            {
                sessioneGara.Sessione.OrarioUTC = _utilityClass.CustomToUniversalTime(sessioneGara.Sessione.Orario, Manifestazione.FusoOrario);
                // Nullable times map null to null; a present value is unwrapped and converted.
                sessioneGara.Sessione.OrarioInizioUTC = sessioneGara.Sessione.OrarioInizio == null ? null : _utilityClass.CustomToUniversalTime((DateTime)sessioneGara.Sessione.OrarioInizio, Manifestazione.FusoOrario);
                sessioneGara.Sessione.OrarioFineUTC = sessioneGara.Sessione.OrarioFine == null ? null : _utilityClass.CustomToUniversalTime((DateTime)sessioneGara.Sessione.OrarioFine, Manifestazione.FusoOrario);
                sessioneGara.Sessione.OrarioStartUTC = sessioneGara.Sessione.OrarioStart == null ? null : _utilityClass.CustomToUniversalTime((DateTime)sessioneGara.Sessione.OrarioStart, Manifestazione.FusoOrario);
                sessioneGara.Sessione.OrarioBandieraScacchiUTC = sessioneGara.Sessione.OrarioBandieraScacchi == null ? null : _utilityClass.CustomToUniversalTime((DateTime)sessioneGara.Sessione.OrarioBandieraScacchi, Manifestazione.FusoOrario);
            }
        }
    }
}
