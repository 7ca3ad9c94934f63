using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.GpsData
{
    /// <summary>
    /// Picks a car to follow live on the GPS speed trace and which of its laps to show: the
    /// current and previous laps, those of the cars ahead and behind, its best lap and its save
    /// laps.
    /// </summary>
    public class AddLiveModeForm : Form
    {
        private readonly ComboBox myCars = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Top };
        private readonly CheckBox myPreviousAndCurrent = new CheckBox { Text = "Current and previous laps", Checked = true, Dock = DockStyle.Top };
        private readonly CheckBox myAheadAndBehind = new CheckBox { Text = "Cars ahead and behind", Dock = DockStyle.Top };
        private readonly CheckBox myBestLap = new CheckBox { Text = "Best lap", Dock = DockStyle.Top };
        private readonly CheckBox myAllSaveLaps = new CheckBox { Text = "All save laps", Dock = DockStyle.Top };

        public AddLiveModeForm(List<GpsSpeedCarModel> aListOfCars)
        {
            Text = "Add Live Laps";
            Width = 320;
            Height = 260;
            StartPosition = FormStartPosition.CenterParent;

            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 36 };
            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);
            AcceptButton = ok;
            CancelButton = cancel;

            // Docked to the top, the last added stands highest.
            Controls.Add(myAllSaveLaps);
            Controls.Add(myBestLap);
            Controls.Add(myAheadAndBehind);
            Controls.Add(myPreviousAndCurrent);
            Controls.Add(myCars);
            Controls.Add(buttons);

            myCars.Items.AddRange(aListOfCars.Select(x => x.Id).OrderBy(x => x).Cast<object>().ToArray());
            if (myCars.Items.Count > 0)
                myCars.SelectedIndex = 0;
        }

        public string SelectedCar => myCars.SelectedItem as string;

        public bool ShowPreviousAndCurrentLaps => myPreviousAndCurrent.Checked;

        public bool ShowCarsAheadAndBehind => myAheadAndBehind.Checked;

        public bool ShowBestLap => myBestLap.Checked;

        public bool ShowAllSaveLaps => myAllSaveLaps.Checked;
    }
}
