/*
 * Builds a modal OK/Cancel dialog with one tickable row per lap on the trace, labelled by car, lap
 * number and truncated lap time. Rows are added in the order of the given list, so a ticked row's
 * index picks the lap at the same index. GetSelectedLaps returns those laps after the dialog
 * closes, leaving the caller to take them off.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using BeldeVel.Core.NETStandard.Helpers;

namespace BrivoVik.WinFormsControls.GpsData
{
    /// <summary>
    /// Lists the laps on the GPS speed trace for the user to tick the ones to take off.
    /// </summary>
    public class RemoveLapsFromGpsAnalysisForm : Form
    {
        private readonly CheckedListBox myListOfLaps = new CheckedListBox();
        private readonly List<LapToGetGpsSpeeds> myLaps;

        public RemoveLapsFromGpsAnalysisForm(List<LapToGetGpsSpeeds> aListOfLaps)
        {
            // The caller's list is kept as given, not copied. It must keep the same order and
            // length from building the rows until GetSelectedLaps is called, or an index would
            // pick a different lap.
            myLaps = aListOfLaps;
            Text = "Remove Laps";
            Width = 360;
            Height = 480;
            StartPosition = FormStartPosition.CenterParent;

            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 36 };
            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);
            AcceptButton = ok;
            CancelButton = cancel;

            myListOfLaps.Dock = DockStyle.Fill;
            myListOfLaps.CheckOnClick = true;
            Controls.Add(myListOfLaps);
            Controls.Add(buttons);

            foreach (var lap in myLaps)
            {
                myListOfLaps.Items.Add("Car " + lap.CarID + "  Lap " + lap.LapNumber + "  " + LapTimeStrings.GetTimeStringTruncated(lap.LapTime));
            }
        }

        /// <summary>
        /// The ticked laps, the same objects as were listed.
        /// </summary>
        public List<LapToGetGpsSpeeds> GetSelectedLaps()
        {
            // Indices come in ascending order, so the result keeps the order of the given list.
            return myListOfLaps.CheckedIndices.Cast<int>().Select(i => myLaps[i]).ToList();
        }
    }
}
