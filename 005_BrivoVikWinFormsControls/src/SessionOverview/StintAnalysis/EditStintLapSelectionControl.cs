using BrivoVik.Core.Definitions.DataContainers;

namespace BrivoVik.WinFormsControls.SessionOverview.StintAnalysis
{
    /// <summary>
    /// Lists the laps of one stint with a tick for each lap that counts in the stint's
    /// calculations. Ticking or unticking a lap sets its Enabled flag, recalculates the container
    /// and shows the new base lap time, degradation and average below the list.
    /// </summary>
    public class EditStintLapSelectionControl : UserControl
    {
        private readonly StintLapContainer myStintLapContainer;
        private readonly CheckedListBox myLaps;
        private readonly Label myResults;

        public EditStintLapSelectionControl(StintLapContainer aStintLapContainer, StintTyreSet aStintTyres, int aStintNumber, string aStintDriver)
        {
            myStintLapContainer = aStintLapContainer;

            string tyres = aStintTyres == null ? "" : string.Join(" / ", aStintTyres.AllTyres().Select(t => t?.TyreID));
            Label header = new Label { Dock = DockStyle.Top, Height = 24, Text = $"Stint {aStintNumber}: {aStintDriver}  {tyres}" };
            myResults = new Label { Dock = DockStyle.Bottom, Height = 24 };
            myLaps = new CheckedListBox { Dock = DockStyle.Fill, CheckOnClick = true };
            foreach (StintLapV2 lap in aStintLapContainer.StintLaps)
            {
                myLaps.Items.Add($"Lap {lap.LapNumber}  {lap.LapTimeStr}", lap.Enabled);
            }
            myLaps.ItemCheck += HandleLapChecked;

            Controls.Add(myLaps);
            Controls.Add(header);
            Controls.Add(myResults);
            ShowResults();
        }

        private void HandleLapChecked(object sender, ItemCheckEventArgs e)
        {
            myStintLapContainer.StintLaps[e.Index].Enabled = e.NewValue == CheckState.Checked;
            myStintLapContainer.RecalculateEnabledLaps();
            ShowResults();
        }

        private void ShowResults()
        {
            myResults.Text = $"Base lap time: {myStintLapContainer.BaseLapTime:0.000}  Degradation: {myStintLapContainer.TyreDegradation:0.000}  Average: {myStintLapContainer.AverageLapTime:0.000}";
        }
    }
}
