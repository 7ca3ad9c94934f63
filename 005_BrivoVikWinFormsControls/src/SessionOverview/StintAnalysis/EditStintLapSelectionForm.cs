/*
 * Shows a dialog for editing which laps of one stint are used, by hosting an
 * EditStintLapSelectionControl built from the given lap container, tyre set, stint number and
 * driver. The control fills panel1. The OK and Cancel buttons only set DialogResult and close the
 * form. The form reads nothing back from the control.
 */
using NLog;

using System;
using System.Windows.Forms;

using BrivoVik.Core.Definitions.DataContainers;
using BrivoVik.Core.Definitions.UIUpdate.Database;
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;
using BrivoVik.Core.Definitions.UIUpdate.Interfaces;

using BeldeVel.Core.WinForms.Controls;

namespace BrivoVik.WinFormsControls.SessionOverview.StintAnalysis
{
    public partial class EditStintLapSelectionForm : BaseHHForm
    {
        private EditStintLapSelectionControl _editStintLapSelectionControl;

        public EditStintLapSelectionForm(StintLapContainer aStintLapContainer, StintTyreSet aStintTyres, int aStintNumber, string aStintDriver)
        {
            InitializeComponent();
            // The result starts as Cancel, so btn_OK_Click is the only path in this class that
            // reports OK.
            this.DialogResult = DialogResult.Cancel;

            // The control is built after InitializeComponent because panel1 must already exist to
            // host it.
            _editStintLapSelectionControl = new EditStintLapSelectionControl(aStintLapContainer, aStintTyres, aStintNumber, aStintDriver);
            panel1.Controls.Add(_editStintLapSelectionControl);
            _editStintLapSelectionControl.Dock = DockStyle.Fill;
        }

        private void btn_OK_Click(object sender, EventArgs e)
        {
            // DialogResult is set before Close so the caller sees OK once the dialog returns.
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        private void btn_Cancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }
    }
}
