/*
 * Dialog that loads a list of annotation keys, shows one editing row per key inside a container,
 * and hands the edited keys back. The constructor adds the container to the top row of the button
 * table and then adds a StrategyOverviewAnnotationConfigControl for each key, in array order.
 * DialogResult stays Cancel unless the OK button sets it to OK.
 */
using DevComponents.DotNetBar;
using global::System;
using global::System.Collections.Generic;

namespace BrivoVik.WinFormsControls.SessionOverview.StrategyOverview
{
    public partial class StrategyOverviewAnnotationConfigForm : BaseHHForm
    {
        private StrategyOverviewAnnotationConfigContainer StrategyOverviewParameterContainer1;

        public StrategyOverviewAnnotationConfigForm(string[] aCurrentParameters)
        {
            InitializeComponent();
            // Cancel is the result unless OK is clicked.
            this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.StrategyOverviewParameterContainer1 = new StrategyOverviewAnnotationConfigContainer();
            TableLayoutPanel1.Controls.Add(this.StrategyOverviewParameterContainer1, 0, 0);
            this.StrategyOverviewParameterContainer1.BackColor = System.Drawing.Color.White;
            // The container spans all three columns so it fills the whole top row above the OK and
            // Cancel buttons.
            TableLayoutPanel1.SetColumnSpan(this.StrategyOverviewParameterContainer1, 3);
            this.StrategyOverviewParameterContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.StrategyOverviewParameterContainer1.Location = new System.Drawing.Point(3, 3);
            this.StrategyOverviewParameterContainer1.Name = "StrategyOverviewParameterContainer1";
            this.StrategyOverviewParameterContainer1.Size = new System.Drawing.Size(407, 273);
            this.StrategyOverviewParameterContainer1.TabIndex = 0;

            foreach (string cParameter in aCurrentParameters)
            {
                // An empty key still produces a row, filled with the control's defaults.
                StrategyOverviewAnnotationConfigControl _StratOverviewParameter = new StrategyOverviewAnnotationConfigControl(cParameter);
                StrategyOverviewParameterContainer1.AddParameter(_StratOverviewParameter);
            }
        }

        public List<string> GetStrategyOverviewAnnotations()
        {
            // This reads whatever the container holds, no matter which button closed the dialog.
            return StrategyOverviewParameterContainer1.GetAnnotations();
        }

        private void btn_Ok_Click(object sender, EventArgs e)
        {
            // On a modal form, setting DialogResult closes the form with that result.
            this.DialogResult = System.Windows.Forms.DialogResult.OK;
        }

        private void btn_Cancel_Click(object sender, EventArgs e)
        {
            this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
        }
    }
}
