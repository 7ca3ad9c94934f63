/*
 * Fixes the generic grid base to manufacturer championship point items, adding nothing beyond two
 * constructors that hand off to the base.
 */
using System.ComponentModel;
using DevComponents.DotNetBar;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;

namespace BrivoVik.WinFormsControls.Scoreboards.AdditionalForms
{
    public class ManufacturersPointsDGV : OptionsDGV<ScoreboardDataContainers.ChampionshipScoreboard.ManufacturersChampionshipPointsItem>
    {
        
        /// <summary>
        /// ManufacturerChampionshipStartingPointsForm builds its grid with this one.
        /// </summary>
        public ManufacturersPointsDGV()
        {
        }

        public ManufacturersPointsDGV(IContainer container)
            : base(container)
        {
        }

    }
}
