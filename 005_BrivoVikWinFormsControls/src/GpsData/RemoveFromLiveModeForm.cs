/*
 * Builds a modal OK/Cancel dialog that shows each lap selection as one tickable line. After the
 * dialog closes, it hands back the ticked selections. Rows are added in the order of the copied
 * selection list, so a row's index is the index of its selection in that copy.
 * GetSelectedSelections maps the ticked indices back through the copy. The form itself removes
 * nothing; the caller acts on what it returns.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace BrivoVik.WinFormsControls.GpsData
{
    /// <summary>
    /// Lists the trace's lap selections for the user to tick the ones to drop.
    /// </summary>
    public class RemoveFromLiveModeForm : Form
    {
        private readonly CheckedListBox myListOfSelections = new CheckedListBox();
        private readonly List<GpsSpeedGraphDataSelection> mySelections;

        public RemoveFromLiveModeForm(List<GpsSpeedGraphDataSelection> aListOfSelections)
        {
            // A copy, so the caller can remove the ticked ones from its own list.
            mySelections = aListOfSelections.ToList();
            Text = "Remove Laps";
            Width = 360;
            Height = 480;
            StartPosition = FormStartPosition.CenterParent;

            var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, FlowDirection = FlowDirection.RightToLeft, Height = 36 };
            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            buttons.Controls.Add(cancel);
            // With right-to-left flow, Cancel is added first and sits at the far right, with OK to
            // its left; their DialogResult values close the modal form.
            buttons.Controls.Add(ok);
            AcceptButton = ok;
            CancelButton = cancel;

            myListOfSelections.Dock = DockStyle.Fill;
            myListOfSelections.CheckOnClick = true;
            Controls.Add(myListOfSelections);
            // Docking is laid out from the last added control back to the first. The bottom button
            // bar therefore takes its strip first, and the list, added earlier, fills the rest.
            Controls.Add(buttons);

            foreach (var selection in mySelections)
            {
                var text = "Car " + selection.CarId + "  " + selection.Type;
                // A stored lap adds its session name and lap number. Any other type only adds
                // whether the cars ahead and behind are shown, for example "Car 7  Live  with cars
                // ahead and behind".
                if (selection.Type == eGraphDataSelectionType.FromDatabase)
                    text += "  " + selection.SessionName + "  Lap " + selection.LapNumber;
                else if (selection.ShowInFrontAndBehind)
                    text += "  with cars ahead and behind";
                myListOfSelections.Items.Add(text);
            }
        }

        public List<GpsSpeedGraphDataSelection> GetSelectedSelections()
        {
            // CheckedIndices are list box positions in ascending order; for example, ticking rows
            // 0 and 2 returns the first and third selections of the copy.
            return myListOfSelections.CheckedIndices.Cast<int>().Select(i => mySelections[i]).ToList();
        }
    }
}
