/*
 * Grid for the IndyCar qualifying scoreboard, bound to a list of row containers, with a base
 * row-colour function that returns red for any row. Only the ProjectedLapTime column gets its own
 * colouring; every other column uses the base formatting. When both the projected time and the
 * best lap are real values and the projected one is larger, the cell takes the user's
 * slower-projected colour. In all other ProjectedLapTime cases it falls back to
 * PaintBestableTimeDataType.
 */
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.WinFormsControls.ElementConfiguration;
using BrivoVik.WinFormsControls.Scoreboards.ScoreboardDataContainers;
using System;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Windows.Forms;
using Thread = System.Threading.Thread;

namespace BrivoVik.WinFormsControls.Scoreboards.ScoreboardDgvs
{
    /// <summary>
    /// A datagridview to hold a Qualifying Indycar scoreboard
    /// </summary>
    public class IndyCarQualifyingScoreboardDGV : ScoreboardDGV<IndyCarQualifyingScoreboardDataContainer>
    {
        public IndyCarQualifyingScoreboardDGV(AdvBindingList<IndyCarQualifyingScoreboardDataContainer> aList)
            : base(aList, "", (o) => Color.Red, true, false, false)
        {
        }
        protected override Color[] GetCellFormatColours(object sender, DataGridViewCellFormattingEventArgs e)
        {
            if (Columns[e.ColumnIndex].Name.Equals("ProjectedLapTime"))
            {
                double projTime = myList[e.RowIndex].ProjectedLapTime.Value;
                // double.MinValue and double.MaxValue are treated as "no time", so a row lacking
                // either value skips the slower check. Example: projected 71.2 against best 70.8
                // takes the slower colour, while projected 70.5 goes to PaintBestableTimeDataType.
                if (projTime != double.MinValue && projTime != double.MaxValue)
                {
                    double lapTime = myList[e.RowIndex].BestLapTime;
                    if (lapTime != double.MinValue && lapTime != double.MaxValue)
                    {
                        if (projTime > lapTime)
                        {
                            Color color = WinFormsControlsUserOptions.SlowerProjectedTimeColour;
                            // If the option is Empty or Transparent, the cell uses the row's blank
                            // colour so it matches an unhighlighted cell. In both branches the
                            // second array entry is derived from the first by GetTextColor.
                            if (color == Color.Empty || color == Color.Transparent)
                            { return new Color[] { GetRowBlankColor(e.RowIndex), BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetTextColor(GetRowBlankColor(e.RowIndex)) }; }
                            return new Color[] { color, BeldeVel.Core.WinForms.Helpers.ColorFunctionsWinForms.GetTextColor(color) };
                        }
                    }
                }
                return PaintBestableTimeDataType(e);
            }
            return base.GetCellFormatColours(sender, e);
        }
    }
}
