/*
 * Lets the user pick one car from the options' car parameters. The constructor adds one drop-down
 * entry per car in list order and preselects the first, so the drop-down index lines up with the
 * list index. The caller reads CarNumber or CarParameters after the dialog closes.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using BrivoVik.WinFormsControls;

namespace BrivoVik.StrategySimulation.Planner
{
    public partial class StrategyPlannerSelectCarForm : BaseHHForm
    {
        private IList<IStrategyPlannerCarParameters> _carParameters;

        public StrategyPlannerSelectCarForm(IStrategyPlannerOptions options)
        {
            _carParameters = options.CarParameters;

            InitializeComponent();
            // Starts as Cancel so that closing the window any way other than OK reports
            // cancellation; only btn_OK_Click switches it to OK.
            DialogResult = System.Windows.Forms.DialogResult.Cancel;

            foreach (var car in _carParameters)
            {
                var item = new DevComponents.DotNetBar.ComboBoxItem();
                item.Text = car.Name;
                cmb_Car.Items.Add(item);
            }

            cmb_Car.SelectedIndex = 0;
        }

        public string CarNumber
        {
            get => ((DevComponents.DotNetBar.ComboBoxItem)cmb_Car.SelectedItem).Text;
        }

        public IStrategyPlannerCarParameters CarParameters
        {
            get => _carParameters[cmb_Car.SelectedIndex];
        }

        private void btn_OK_Click(object sender, EventArgs e)
        {
            DialogResult = System.Windows.Forms.DialogResult.OK;
            Close();
        }

        private void btn_Cancel_Click(object sender, EventArgs e)
        {
            Close();
        }
    }
}
