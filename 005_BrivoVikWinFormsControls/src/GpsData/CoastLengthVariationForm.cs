using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.GpsData
{
    /// <summary>
    /// The coast-length figure per lap shown on the trace: each lap's longest coast and its
    /// brake-zone coast and brake distances, with the mean and the spread (largest minus
    /// smallest) of the longest coasts below.
    /// </summary>
    public class CoastLengthVariationForm : Form
    {
        public CoastLengthVariationForm(List<CurrentlyShowLap> aListOfLaps)
        {
            Text = "Coast Length Variation";
            Width = 460;
            Height = 420;
            StartPosition = FormStartPosition.CenterParent;

            var list = new ListView { Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true };
            list.Columns.Add("Car", 60);
            list.Columns.Add("L#", 50);
            list.Columns.Add("LT", 90);
            list.Columns.Add("Coast Length", 90);
            list.Columns.Add("Coast Point", 80);
            list.Columns.Add("Brake Point", 80);
            foreach (var lap in aListOfLaps)
            {
                list.Items.Add(new ListViewItem(new[] { lap.CarId, lap.LapNumber.ToString(), lap.LapTime, lap.FormattedCoastLength, lap.FormattedDistanceToStartCoast, lap.FormattedDistanceToStartBrake }));
            }

            var summary = new Label { Dock = DockStyle.Bottom, Height = 24 };
            if (aListOfLaps.Count > 0)
            {
                var coastLengths = aListOfLaps.Select(x => x.Lap.Lap.LongestCoastDistance).ToList();
                summary.Text = "Mean " + coastLengths.Average().ToString("0.0") + "   Variation " + (coastLengths.Max() - coastLengths.Min()).ToString("0.0");
            }

            Controls.Add(list);
            Controls.Add(summary);
        }
    }
}
