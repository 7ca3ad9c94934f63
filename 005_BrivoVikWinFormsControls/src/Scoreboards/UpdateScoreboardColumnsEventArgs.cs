/*
 * Carries the column options and car numbers passed along with an event that asks for scoreboard
 * columns to be updated.
 */
using System.Collections.Generic;

namespace BrivoVik.WinFormsControls.Scoreboards
{
    public class UpdateScoreboardColumnsEventArgs : System.EventArgs
    {
        public ColumnOptionsFormParameters ColumnOptionsFormParameters { get; set; }
    }

    public class ColumnOptionsFormParameters
    {
        public List<ScoreboardColumnOptions> ScoreboardColumnOptions { get; set; }
        public List<string> CarNumbers { get; set; }
    }
}
