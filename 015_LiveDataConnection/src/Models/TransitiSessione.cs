/*
 * Wraps a Manifestazione, Gara, Sessione and an array of TransitiIscritto, and its constructor
 * fills UTC fields at once: first the Sessione times, then every Transito inside every
 * TransitiIscritto. All conversions pass Manifestazione.FusoOrario to
 * IUtilityClass.CustomToUniversalTime and write into the given objects, so the caller sees the
 * updates.
 */
using System;
using LiveDataConnection.Interfaces;

namespace LiveDataConnection.Models
{
    public class TransitiSessione
    {
        private readonly IUtilityClass _utilityClass;

        public Manifestazione Manifestazione { get; set; }
        public Gara Gara { get; set; }
        public Sessione Sessione { get; set; }
        public TransitiIscritto[] Transiti { get; set; }

        public TransitiSessione(Manifestazione manifestazione, Gara gara, Sessione sessione, TransitiIscritto[] transiti)
        {
            Manifestazione = manifestazione;
            Gara = gara;
            Sessione = sessione;
            Transiti = transiti;

            // The properties and this helper must be in place before the two calculation calls,
            // which read them.
            _utilityClass = new UtilityClass();

            CalcolaOrariSessioneUTC();
            CalcolaOrariTransitoUTC();
        }


        private void CalcolaOrariSessioneUTC()
        {
            Sessione.OrarioUTC = _utilityClass.CustomToUniversalTime(Sessione.Orario, Manifestazione.FusoOrario);
            // Optional session times convert only when present and otherwise stay null.
            Sessione.OrarioInizioUTC = Sessione.OrarioInizio == null ? null : _utilityClass.CustomToUniversalTime((DateTime)Sessione.OrarioInizio, Manifestazione.FusoOrario);
            Sessione.OrarioFineUTC = Sessione.OrarioFine == null ? null : _utilityClass.CustomToUniversalTime((DateTime)Sessione.OrarioFine, Manifestazione.FusoOrario);
            Sessione.OrarioStartUTC = Sessione.OrarioStart == null ? null : _utilityClass.CustomToUniversalTime((DateTime)Sessione.OrarioStart, Manifestazione.FusoOrario);
            Sessione.OrarioBandieraScacchiUTC = Sessione.OrarioBandieraScacchi == null ? null : _utilityClass.CustomToUniversalTime((DateTime)Sessione.OrarioBandieraScacchi, Manifestazione.FusoOrario);
        }


        private void CalcolaOrariTransitoUTC()
        {
            // Nested loop: with 3 TransitiIscritto holding 4 Transito each, 12 OrarioUTC values
            // are set; an empty array is simply skipped.
            foreach (TransitiIscritto transitoIscritto in Transiti)
            {
                foreach (Transito transito in transitoIscritto.Transiti)
                {
                    transito.OrarioUTC = _utilityClass.CustomToUniversalTime(transito.Orario, Manifestazione.FusoOrario);
                }
            }
        }
    }
}
