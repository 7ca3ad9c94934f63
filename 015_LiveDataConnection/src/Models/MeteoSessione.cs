/*
 * Wraps a Manifestazione, Gara, Sessione and Meteo array and, as soon as it is built, fills the
 * UTC fields of that Sessione and of each Meteo from their local times. Both steps pass
 * Manifestazione.FusoOrario to IUtilityClass.CustomToUniversalTime and write into the given
 * objects, so the caller's instances see the new values.
 */
using System;
using LiveDataConnection.Interfaces;

namespace LiveDataConnection.Models
{
    public class MeteoSessione
    {
        /// <summary>
        /// Created in the constructor and used by the two calculation methods.
        /// </summary>
        private readonly IUtilityClass _utilityClass;
        public Manifestazione Manifestazione { get; set; }
        public Gara Gara { get; set; }
        public Sessione Sessione { get; set; }
        public Meteo[] Meteo { get; set; }

        public MeteoSessione(Manifestazione manifestazione, Gara gara, Sessione sessione, Meteo[] meteo)
        {
            Manifestazione = manifestazione;
            Gara = gara;
            Sessione = sessione;
            Meteo = meteo;

            // The properties and this helper must be set before the calculations below, which read
            // Manifestazione.FusoOrario and the local times.
            _utilityClass = new UtilityClass();

            CalcolaOrariSessioneUTC();
            CalcolaOrariMeteoUTC();
        }


        private void CalcolaOrariSessioneUTC()
        {
            Sessione.OrarioUTC = _utilityClass.CustomToUniversalTime(Sessione.Orario, Manifestazione.FusoOrario);
            // Optional times stay null when unset; only present values are cast to DateTime and
            // converted.
            Sessione.OrarioInizioUTC = Sessione.OrarioInizio == null ? null : _utilityClass.CustomToUniversalTime((DateTime)Sessione.OrarioInizio, Manifestazione.FusoOrario);
            Sessione.OrarioFineUTC = Sessione.OrarioFine == null ? null : _utilityClass.CustomToUniversalTime((DateTime)Sessione.OrarioFine, Manifestazione.FusoOrario);
            Sessione.OrarioStartUTC = Sessione.OrarioStart == null ? null : _utilityClass.CustomToUniversalTime((DateTime)Sessione.OrarioStart, Manifestazione.FusoOrario);
            Sessione.OrarioBandieraScacchiUTC = Sessione.OrarioBandieraScacchi == null ? null : _utilityClass.CustomToUniversalTime((DateTime)Sessione.OrarioBandieraScacchi, Manifestazione.FusoOrario);
        }


        private void CalcolaOrariMeteoUTC()
        {
            foreach (Meteo meteo in Meteo)
            {
                meteo.OrarioUTC = _utilityClass.CustomToUniversalTime(meteo.Orario, Manifestazione.FusoOrario);
            }
        }
    }
}
