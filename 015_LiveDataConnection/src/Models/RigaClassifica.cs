/*
 * One ranking row with position, state, ids, lap count, times held as strings and arrays of gaps.
 * FormattaRigaClassifica rewrites those strings in place: apostrophes in times become colons and
 * commas in the speed become dots. It returns nothing, and running it again changes nothing,
 * because converted values have no apostrophes or commas left to replace.
 */
using LiveDataConnection.Models.Enumerations;

namespace LiveDataConnection.Models
{
    public class RigaClassifica
    {
        public int Posizione { get; set; }
        public TipoStatoRisultatoEnum Stato { get; set; }
        public int IscrittoId { get; set; }
        public int PilotaId { get; set; }
        public int Giri { get; set; }
        public string? TempoUltimoGiro { get; set; }
        public string? TempoMigliorGiro { get; set; }
        public string? TempoSessione { get; set; }
        public string? TempoAggregato { get; set; }
        public string? Velocità { get; set; }
        public bool BandieraScacchi { get; set; }
        public string?[] DistaccoTraguardo { get; set; }
        public string?[] DistacchiIntermedi { get; set; }
        public string?[] PrevisioniIntermedi { get; set; }
        public bool? PosizioneMigliorata { get; set; }
        public int? SosteBox { get; set; }
        public string? TempoUltimaSostaBox { get; set; }

        /// <summary>
        /// Both gap arrays are rewritten element by element; null elements pass through unchanged.
        /// </summary>
        public void FormattaRigaClassifica()
        {
            TempoUltimoGiro = FormattaTempoDaHub(TempoUltimoGiro);
            TempoMigliorGiro = FormattaTempoDaHub(TempoMigliorGiro);
            TempoSessione = FormattaTempoDaHub(TempoSessione);
            TempoAggregato = FormattaTempoDaHub(TempoAggregato);
            Velocità = FormattaVelocita(Velocità);

            for (int i = 0; i < DistaccoTraguardo.Length; ++i)
            {
                DistaccoTraguardo[i] = FormattaTempoDaHub(DistaccoTraguardo[i]);
            }
            for (int i = 0; i < DistacchiIntermedi.Length; ++i)
            {
                DistacchiIntermedi[i] = FormattaTempoDaHub(DistacchiIntermedi[i]);
            }
            TempoUltimaSostaBox = FormattaTempoDaHub(TempoUltimaSostaBox);
        }

        /// <summary>
        /// A non-null value that does not end with an apostrophe has every apostrophe replaced by a
        /// colon, so "1'23.456" becomes "1:23.456". A value ending in an apostrophe, such as "12'",
        /// is returned as is, inner apostrophes included, and null stays null.
        /// </summary>
        string? FormattaTempoDaHub(string? tempo)
        {
            if ((tempo != null) && tempo.EndsWith("'") == false)
                return tempo.Replace("'", ":");
            else
                return tempo;
        }

        /// <summary>
        /// Replaces every comma with a dot, so "187,5" becomes "187.5"; null is returned unchanged.
        /// </summary>
        string? FormattaVelocita(string? velocita)
        {
            if (velocita != null)
            {
                return velocita.Replace(",", ".");
            }
            else
                return velocita;
        }
    }
}
