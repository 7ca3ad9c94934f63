/*
 * Keeps a standings table as a list of rows indexed by position. Rows arrive one at a time or as a
 * whole list. Each row is formatted through its own FormattaRigaClassifica before it is stored.
 */
using System.Collections.Generic;
using System.Linq;
using LiveDataConnection.Models;

namespace LiveDataConnection
{
    public class ClassificaBuilder
    {
        #region Public Properties

        public List<RigaClassifica>? Classifica { get; set; }

        #endregion Public Properties

        #region Public Constructors

        public ClassificaBuilder()
        {
            Classifica = new List<RigaClassifica>();
        }

        #endregion Public Constructors

        #region Public Methods

        /// <summary>
        /// Empties the existing list in place, so any caller still holding that list reference also
        /// sees it empty.
        /// </summary>
        public void ResetClassifica()
        {
            Classifica.Clear();
        }

        public void AggiornaRigaClassifica(RigaClassifica riga)
        {
            if (Classifica == null)
            {
                Classifica = new List<RigaClassifica>();
            }
            riga.FormattaRigaClassifica();
            // Posizione is 1-based: Posizione 3 on a five-row list replaces index 2, while a
            // position past the end is stored at its index, with empty slots before it until their rows arrive.
            while (Classifica.Count < riga.Posizione - 1)
            {
                // Gap slots hold null, so anyone reading Classifica must expect and skip null
                // rows.
                Classifica.Add(null!);
            }
            if (Classifica.Count < riga.Posizione)
            {
                Classifica.Add(riga);
            }
            else
            {
                Classifica[riga.Posizione - 1] = riga;
            }
        }

        public void SetClassifica(List<RigaClassifica> righe)
        {
            if (Classifica == null)
            {
                Classifica = new List<RigaClassifica>();
            }
            for (int i = 0; i < righe.Count; i++)
            {
                righe.ElementAt(i).FormattaRigaClassifica();
            }
            // The caller's list becomes the table itself, not a copy, so later changes to righe
            // show up here and the other way round.
            Classifica = righe;
        }

        #endregion Public Methods
    }
}
